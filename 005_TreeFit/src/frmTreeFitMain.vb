' A Windows form for computing genetic distances between populations, fitting trees to them and
' running simulation experiments on those distances. The form holds two pieces of shared state.
' mGenepop holds genotypes read from a GENEPOP file, and mTree holds the tree built most recently.
' The interactive handlers follow a fixed order. The user opens data into mGenepop, picks a
' distance and an algorithm, and then mTree is rebuilt through UseDataFromArrays followed by
' MakeTreeNJ or MakeTreeUPGMA before its text or files are produced. The simulation handlers
' create their own genotype and tree objects and write tab-separated rows to a desktop log or to a
' file the user chooses.
Imports prisanix

Public Class frmTreeFitMain

    ''' <summary>
    ''' Names the kind of input the form can work from: a distance matrix, genotypes, or no data at
    ''' all.
    ''' </summary>
    Public Enum TreeFitDataType
        DistanceMatrix
        Genotypes
        None
    End Enum

    ''' <summary>
    ''' The tree built by the most recent tree handler; each of those handlers replaces it with a
    ''' New UnrootedTree before filling it, and Close Data sets it to Nothing.
    ''' </summary>
    Dim mTree As UnrootedTree
    ''' <summary>
    ''' Genotype data from the last successful GENEPOP open; Nothing means no data is loaded, and
    ''' most handlers then show "You need to open some data first" and return.
    ''' </summary>
    Dim mGenepop As CGenotypesInSamples = Nothing

    ''' <summary>
    ''' Copies the selected text of the focused box; if the active control is not a RichTextBox the
    ''' CType throws and the empty Catch swallows it, so the menu item then does nothing.
    ''' </summary>
    Private Sub Menu_Copy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
            CopyToolStripMenuItem.Click
        Try
            Dim rtb As RichTextBox = CType(ActiveControl, RichTextBox)
            Clipboard.SetDataObject(rtb.SelectedText)
        Catch
        End Try
    End Sub
    Private Sub Menu_NJ_TreeViewFile_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Shows observed against fitted distances for whatever tree mTree already holds; no tree is
    ''' built here.
    ''' </summary>
    Private Sub Menu_NJ_R2_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Update repaints the form before the work starts, because all work runs on the UI thread
        ' and the window would otherwise stay stale until the handler returns.
        Me.Update()
        If mGenepop Is Nothing Then
            MessageBox.Show("You need to open some data first.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        rtbOutput.Text = "NJ Tree" + vbCrLf + vbCrLf + mTree.ObsVsFittedDistances_ToString()
        tabsTreeFit.SelectedTab = tabOutput
        Beep()
    End Sub


    ''' <summary>
    ''' Writes a tree view file from the current mTree after a UPGMA build; a cancelled save dialog
    ''' returns "" and ends the handler before anything is built or written.
    ''' </summary>
    Private Sub Menu_UPGMA_TreeViewFile_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim FileName, filterString As String


        Me.Update()
        If mTree Is Nothing Then
            MessageBox.Show("You need to open some data first.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        filterString = "Tree view file | .tre"
        FileName = FileProcedures.Files_GetFileNameToSaveAs(filterString, "Name of File to Create")

        If FileName = "" Then
            Exit Sub
        End If
        Me.Update()

        ' MakeTreeUPGMA is called on the existing mTree just before writing, so the file follows
        ' this UPGMA call rather than the algorithm used when mTree was last built, and mTree
        ' keeps that result afterwards.
        mTree.MakeTreeUPGMA()
        ' An empty title is passed, unlike the main tree view handler, which passes the distance
        ' name and algorithm.
        mTree.MakeTreeViewFile(FileName, "")

        MessageBox.Show("Done.", "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.None)
    End Sub

    ''' <summary>
    ''' Runs UPGMA on the current mTree and shows the observed and fitted distances under a "UPGMA
    ''' Tree" heading on the Output tab.
    ''' </summary>
    Private Sub Menu_UPGMA_R2_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Update()
        If mTree Is Nothing Then
            MessageBox.Show("You need to open some data first.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Me.Update()
        mTree.MakeTreeUPGMA()

        rtbOutput.Text = "UPGMA Tree" + vbCrLf + vbCrLf + mTree.ObsVsFittedDistances_ToString()
        tabsTreeFit.SelectedTab = tabOutput
        Beep()
    End Sub

    ''' <summary>
    ''' Reads a GENEPOP file into a new mGenepop and shows its genotypes on the Input tab; the
    ''' existing mTree is not touched, so a tree from earlier data stays until another tree handler
    ''' or Close Data replaces it.
    ''' </summary>
    Private Sub menu_OpenGENEPOPFileToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OpenGENEPOPFileToolStripMenuItem.Click
        Dim FileToOpen As String
        Dim FileToOpenName As String

        Me.Update()
        ' open genepop file
        Try
            ' If the dialog call throws, FileToOpen stays Nothing; in Visual Basic, Nothing = ""
            ' is True for strings, so the check below exits in that case as well as on cancel.
            FileToOpen = FileProcedures.Files_GetFileNameToOpen("Text files | *.txt", _
                                                                "Name of GENEPOP file.")
        Catch
        End Try

        If FileToOpen = "" Then
            Exit Sub
        End If

        FileToOpenName = My.Computer.FileSystem.GetName(FileToOpen)

        ' The placeholder text is painted by the Update below, so it shows while the file is being
        ' read.
        rtbInput.Text = "Opening data... Please wait"
        Me.Update()

        Try
            ' The previous data object is replaced before the read, so a failed read leaves no
            ' data at all rather than the older data.
            mGenepop = New CGenotypesInSamples
            ' A False return clears the Input tab without a message. Only an exception shows
            ' "Unable to open". Either way no data is left open.
            If mGenepop.ReadGENEPOPFile(FileToOpen) = False Then
                mGenepop = Nothing
                rtbInput.Text = ""
                Exit Sub
            End If

        Catch
            MessageBox.Show("Unable to open GENEPOP file.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            mGenepop = Nothing
            rtbInput.Text = ""
            Exit Sub
        End Try
        ' Only the success path reaches here; it fills the Input tab with the genotypes and
        ' switches to that tab.
        rtbInput.Text = mGenepop.GenotypesToString()
        tabsTreeFit.SelectedTab = tabInput

    End Sub

    ''' <summary>
    ''' Resets both shared fields and both text boxes; after this, every handler that checks
    ''' mGenepop shows the "open some data first" message.
    ''' </summary>
    Private Sub Menu_CloseDataToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseDataToolStripMenuItem.Click
        mTree = Nothing
        mGenepop = Nothing
        rtbInput.Text = ""
        rtbOutput.Text = ""
    End Sub

    ''' <summary>
    ''' Simulation study run over four migration levels. For each level a reference data set is
    ''' simulated, and its Ds and pairwise theta matrices are written to the second desktop log.
    ''' Then NReps replicate data sets are simulated for each of three locus counts, four trees are
    ''' built per replicate, and one row per tree goes to the first log.
    ''' </summary>
    Private Sub CoalescentTestToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim MigrationRate As Double
        Dim EvolModel As String
        Dim Ne, NSampled, NLoci, NGenerations As Integer
        ' Fixed at 8; every matrix loop below walks indices 0 to 7, so the simulated matrices must
        ' be at least 8 by 8.
        Dim NPops As Integer = 8
        Dim NReps As Integer
        Dim RunID As String
        Dim mu As Double = 0.0002
        Dim MigInd, Rep, NLociInd, pop1, pop2 As Integer
        Dim TrueHistory, MigHist As CMigrationHistory
        Dim TrueGenotypes, Genotypes As CGenotypesInSamples
        Dim DsTrue, ThetaTrue, DsSim, ThetaSim, Fitted As Double(,)
        Dim GlobalTheta, Hexp, R2, SSObs, SSFitted As Double
        Dim Tree As UnrootedTree

        Ne = 1000
        NReps = 1000
        EvolModel = "SSM"
        NSampled = 200
        ' Now is captured once, so every row of one run carries the same RunID.
        RunID = "Date_" & Now
        NGenerations = 10000

        ' Both logs are cleared at the start so each run begins with empty logs; the header row
        ' has twelve columns to match the rows written below.
        FileProcedures.ClearDesktopLog()
        FileProcedures.ClearDesktopLog2()
        FileProcedures.WriteToDesktopLog("ID" & vbTab & "EvoModel" & vbTab & "NPops" & vbTab & "Ne" & vbTab & _
                                         "MigrationRate" & vbTab & "NLoci" & vbTab & "u" & vbTab & "Distance" & vbTab & _
                                         "TreeType" & vbTab & "R2" & vbTab & "SSObs" & vbTab & "SSFitted" & vbCrLf)

        ' MigInd selects the rate: 1 gives 0.01, 2 gives 0.003, 3 gives 0.001 and 4 gives 0.0001;
        ' the value is written into the log rows.
        For MigInd = 1 To 4
            TrueHistory = New CMigrationHistory
            TrueGenotypes = New CGenotypesInSamples
            If MigInd = 1 Then MigrationRate = 0.01
            If MigInd = 2 Then MigrationRate = 0.003
            If MigInd = 3 Then MigrationRate = 0.001
            If MigInd = 4 Then MigrationRate = 0.0001

            ' The reference data set. Its DsTrue and ThetaTrue matrices are the baseline that
            ' every replicate's SSObs and SSFitted are measured against, for this migration level
            ' only.
            TrueGenotypes.SimulateCoalescentData_Migration(TrueHistory)
            DsTrue = TrueGenotypes.Ds()
            ThetaTrue = TrueGenotypes.ThetaWCPairwise()
            Hexp = TrueGenotypes.HexpGlobal()
            GlobalTheta = TrueGenotypes.ThetaWC()

            FileProcedures.WriteToDesktopLog2(MigrationRate & vbCrLf)
            FileProcedures.WriteToDesktopLog2("Hexp = " & Hexp & vbCrLf)
            FileProcedures.WriteToDesktopLog2("Global FST = " & vbTab & GlobalTheta & vbCrLf)

            ' Each matrix is printed as a lower triangle: row 0 is an empty line, and row 7 holds
            ' seven values.
            FileProcedures.WriteToDesktopLog2("DS" & vbCrLf)
            ' Only the lower triangle is printed, so the diagonal is skipped.
            For pop1 = 0 To NPops - 1
                For pop2 = 0 To pop1 - 1
                    FileProcedures.WriteToDesktopLog2(DsTrue(pop1, pop2) & vbTab)
                Next pop2
                FileProcedures.WriteToDesktopLog2(vbCrLf)
            Next pop1

            FileProcedures.WriteToDesktopLog2("FST" & vbCrLf)
            For pop1 = 0 To NPops - 1
                For pop2 = 0 To pop1 - 1
                    FileProcedures.WriteToDesktopLog2(ThetaTrue(pop1, pop2) & vbTab)
                Next pop2
                FileProcedures.WriteToDesktopLog2(vbCrLf)
            Next pop1
            FileProcedures.WriteToDesktopLog2(vbCrLf & vbCrLf)

            ' At the fourth level the handler returns right after logging the reference matrices,
            ' so replicates run only for the first three rates and the two closing beeps are never
            ' reached.
            If MigInd = 4 Then
                Exit Sub
            End If

            ' Four beeps mark the end of the reference phase for this rate.
            Beep()
            Beep()
            Beep()
            Beep()

            ' 1000 replicates times 3 locus counts gives 3000 simulations per rate; each writes
            ' four rows, so one rate adds 12000 rows and a full run adds 36000.
            For Rep = 1 To NReps
                For NLociInd = 1 To 3
                    ' Choose picks by position: NLociInd 1 gives 6, 2 gives 12 and 3 gives 24; the
                    ' value labels the log row.
                    NLoci = Choose(NLociInd, 6, 12, 24)

                    MigHist = New CMigrationHistory
                    Genotypes = New CGenotypesInSamples
                    Tree = New UnrootedTree
                    ' Same mapping as at the top of the MigInd loop, so MigrationRate holds the
                    ' same value here.
                    If MigInd = 1 Then MigrationRate = 0.01
                    If MigInd = 2 Then MigrationRate = 0.003
                    If MigInd = 3 Then MigrationRate = 0.001
                    If MigInd = 4 Then MigrationRate = 0.0001

                    ' Each replicate gets a fresh history, genotype object and tree, so no state
                    ' carries over between replicates.
                    Genotypes.SimulateCoalescentData_Migration(MigHist)
                    DsSim = Genotypes.Ds()
                    ThetaSim = Genotypes.ThetaWCPairwise()

                    ' Infinite Ds entries are replaced with 999 so that tree building and the sums
                    ' of squares below work on finite numbers. Only DsSim gets this treatment;
                    ' ThetaSim is used as returned.
                    For pop1 = 0 To NPops - 1
                        For pop2 = 0 To NPops - 1
                            If Double.IsInfinity(DsSim(pop1, pop2)) Then
                                DsSim(pop1, pop2) = 999
                            End If
                        Next pop2
                    Next pop1

                    ' Ds, UPGMA
                    Tree = New UnrootedTree
                    ' Ds with UPGMA. SSObs sums the squared gap between the reference and
                    ' simulated distances over the 28 lower-triangle pairs of 8 populations.
                    ' SSFitted does the same between the reference and the tree-fitted distances.
                    ' For example, a pair with true 0.5, simulated 0.7 and fitted 0.6 adds 0.04 to
                    ' SSObs and 0.01 to SSFitted.
                    Tree.UseDataFromArrays(Genotypes.PopIDs, DsSim)
                    Tree.MakeTreeUPGMA()
                    Fitted = Tree.FittedDistances()
                    R2 = Tree.RSquared()
                    SSObs = 0
                    For pop1 = 0 To NPops - 1
                        For pop2 = 0 To pop1 - 1
                            SSObs += (DsTrue(pop1, pop2) - DsSim(pop1, pop2)) ^ 2
                        Next pop2
                    Next pop1
                    SSFitted = 0
                    For pop1 = 0 To NPops - 1
                        For pop2 = 0 To pop1 - 1
                            SSFitted += (DsTrue(pop1, pop2) - Fitted(pop1, pop2)) ^ 2
                        Next pop2
                    Next pop1
                    FileProcedures.WriteToDesktopLog(RunID & vbTab & "Tree" & vbTab & NPops & vbTab & Ne & vbTab & _
                                                     MigrationRate & vbTab & NLoci & vbTab & mu & vbTab & _
                                                     "DS" & vbTab & "UPGMA" & vbTab & R2 & vbTab & SSObs & vbTab & SSFitted & vbCrLf)

                    ' Ds, NJ
                    Tree = New UnrootedTree
                    ' Ds with NJ on the same DsSim; SSObs depends only on DsTrue and DsSim, so
                    ' this row's SSObs equals the UPGMA row's.
                    Tree.UseDataFromArrays(Genotypes.PopIDs, DsSim)
                    Tree.MakeTreeNJ(False)
                    Fitted = Tree.FittedDistances()
                    R2 = Tree.RSquared()
                    SSObs = 0
                    For pop1 = 0 To NPops - 1
                        For pop2 = 0 To pop1 - 1
                            SSObs += (DsTrue(pop1, pop2) - DsSim(pop1, pop2)) ^ 2
                        Next pop2
                    Next pop1
                    SSFitted = 0
                    For pop1 = 0 To NPops - 1
                        For pop2 = 0 To pop1 - 1
                            SSFitted += (DsTrue(pop1, pop2) - Fitted(pop1, pop2)) ^ 2
                        Next pop2
                    Next pop1
                    FileProcedures.WriteToDesktopLog(RunID & vbTab & "Tree" & vbTab & NPops & vbTab & Ne & vbTab & _
                                                     MigrationRate & vbTab & NLoci & vbTab & mu & vbTab & _
                                                     "DS" & vbTab & "NJ" & vbTab & R2 & vbTab & SSObs & vbTab & SSFitted & vbCrLf)

                    ' FST, UPGMA
                    Tree = New UnrootedTree
                    ' FST with UPGMA: the same scoring as the Ds blocks, but measured against
                    ' ThetaTrue and ThetaSim.
                    Tree.UseDataFromArrays(Genotypes.PopIDs, ThetaSim)
                    Tree.MakeTreeUPGMA()
                    Fitted = Tree.FittedDistances()
                    R2 = Tree.RSquared()
                    SSObs = 0
                    For pop1 = 0 To NPops - 1
                        For pop2 = 0 To pop1 - 1
                            SSObs += (ThetaTrue(pop1, pop2) - ThetaSim(pop1, pop2)) ^ 2
                        Next pop2
                    Next pop1
                    SSFitted = 0
                    For pop1 = 0 To NPops - 1
                        For pop2 = 0 To pop1 - 1
                            SSFitted += (ThetaTrue(pop1, pop2) - Fitted(pop1, pop2)) ^ 2
                        Next pop2
                    Next pop1
                    FileProcedures.WriteToDesktopLog(RunID & vbTab & "Tree" & vbTab & NPops & vbTab & Ne & vbTab & _
                                                     MigrationRate & vbTab & NLoci & vbTab & mu & vbTab & _
                                                     "FST" & vbTab & "UPGMA" & vbTab & R2 & vbTab & SSObs & vbTab & SSFitted & vbCrLf)

                    ' FST, NJ
                    Tree = New UnrootedTree
                    ' FST with NJ; as with Ds, SSObs repeats the value of the FST UPGMA row, and
                    ' only R2 and SSFitted differ.
                    Tree.UseDataFromArrays(Genotypes.PopIDs, ThetaSim)
                    Tree.MakeTreeNJ(False)
                    Fitted = Tree.FittedDistances()
                    R2 = Tree.RSquared()
                    SSObs = 0
                    For pop1 = 0 To NPops - 1
                        For pop2 = 0 To pop1 - 1
                            SSObs += (ThetaTrue(pop1, pop2) - ThetaSim(pop1, pop2)) ^ 2
                        Next pop2
                    Next pop1
                    SSFitted = 0
                    For pop1 = 0 To NPops - 1
                        For pop2 = 0 To pop1 - 1
                            SSFitted += (ThetaTrue(pop1, pop2) - Fitted(pop1, pop2)) ^ 2
                        Next pop2
                    Next pop1
                    FileProcedures.WriteToDesktopLog(RunID & vbTab & "Tree" & vbTab & NPops & vbTab & Ne & vbTab & _
                                                     MigrationRate & vbTab & NLoci & vbTab & mu & vbTab & _
                                                     "FST" & vbTab & "NJ" & vbTab & R2 & vbTab & SSObs & vbTab & SSFitted & vbCrLf)
                Next NLociInd
            Next Rep
        Next MigInd
        Beep()
        Beep()
    End Sub

    ''' <summary>
    ''' Only shows a message box; no data, tree or file is produced.
    ''' </summary>
    Private Sub MakeTreeViewFileFromSimulatedDataToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        MsgBox("This program is being used for research in the Halvorsen lab and is not available for public use.")

    End Sub

    Private Sub frmTreeFitMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Seeds Visual Basic's Rnd generator from the system timer, so any code that draws from
        ' Rnd gets a different sequence in each session.
        Randomize()
    End Sub


    ''' <summary>
    ''' Runs NJ on the current mTree, passing True instead of the False used elsewhere, and lists
    ''' its branches on the Output tab.
    ''' </summary>
    Private Sub ViewBranchLengthsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Update()
        mTree.MakeTreeNJ(True)

        rtbOutput.Text = "NJ Tree" + vbCrLf + vbCrLf
        rtbOutput.Text += mTree.BranchesToString()
        tabsTreeFit.SelectedTab = tabOutput
        Beep()
    End Sub


    ''' <summary>
    ''' Bias study. For 12 outer passes and nine sample sizes, the handler simulates an 8-population
    ''' bifurcating history and builds NJ trees from Da, pairwise theta and Ds. For each tree it
    ''' logs PercentTerminal. For selected sizes it also writes tree view files whose names start
    ''' with the chosen save path.
    ''' </summary>
    Private Sub BiasSimulationToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
            BiasSimulationToolStripMenuItem.Click

        ' One history object is reused; MakeIsoHist_PerfectBifurcatingTree is called on it at the
        ' start of every pass.
        Dim isohist As New CIsolationHistory
        Dim NInds, i, j As Integer
        Dim DaTerm, DsTerm, thetaTerm As Double
        Dim DaTree, DsTree, ThetaTree As UnrootedTree
        Dim genotypes As CGenotypesInSamples
        Dim DaMatrix, DsMatrix, ThetaMatrix As Double(,)
        Dim fnTree As String

        FileProcedures.ClearDesktopLog()
        FileProcedures.WriteToDesktopLog("NInds" + vbTab + "%Terminal_Da" + vbTab + "%Terminal_theta" + vbCrLf)

        ' The chosen name is used as a prefix: a choice of C:\out\run produces
        ' C:\out\runTheta4.tre, C:\out\runDa4.tre and so on.
        fnTree = FileProcedures.Files_GetFileNameToSaveAs("Tree view file | ", "Name of File to Create")

        For i = 1 To 12

            For j = 1 To 9

                ' Choose maps j to doubling sizes: j = 1 gives 4, j = 5 gives 64, and j = 9 gives
                ' 1024.
                NInds = Choose(j, 4, 8, 16, 32, 64, 128, 256, 512, 1024)

                ' The fourth argument is twice NInds, for example 8 when NInds is 4; the split
                ' times 25, 100 and 400 are fixed for every pass.
                isohist.MakeIsoHist_PerfectBifurcatingTree(8, 2000, 10000, 2 * NInds, "IAM", 0.0005, New Integer() {25, 100, 400})
                genotypes = New CGenotypesInSamples
                genotypes.SimulateCoalescentData_Isolation(isohist)

                ' Da
                DaMatrix = genotypes.Da

                DaTree = New UnrootedTree
                DaTree.UseDataFromArrays(genotypes.PopIDs, DaMatrix)
                DaTree.MakeTreeNJ(False)
                ' Each of the three trees is built from the same simulated genotypes, so the three
                ' rows for one NInds compare distances on identical data.
                DaTerm = DaTree.PercentTerminal
                FileProcedures.WriteToDesktopLog(NInds & vbTab & "Da" & vbTab & DaTerm & vbCrLf)

                ' theta 
                ThetaMatrix = genotypes.ThetaWCPairwise()
                ThetaTree = New UnrootedTree
                ThetaTree.UseDataFromArrays(genotypes.PopIDs, ThetaMatrix)
                ThetaTree.MakeTreeNJ(False)
                thetaTerm = ThetaTree.PercentTerminal
                FileProcedures.WriteToDesktopLog(NInds & vbTab & "theta" & vbTab & thetaTerm & vbCrLf)

                ' Ds
                DsMatrix = genotypes.Ds
                DsTree = New UnrootedTree
                DsTree.UseDataFromArrays(genotypes.PopIDs, DsMatrix)
                DsTree.MakeTreeNJ(False)
                DsTerm = DsTree.PercentTerminal
                FileProcedures.WriteToDesktopLog(NInds & vbTab & "Ds" & vbTab & DsTerm & vbCrLf)

                ' All 12 outer passes reach NInds 4, so the text boxes and the three "4" files are
                ' overwritten each time, and what remains comes from the last pass.
                If NInds = 4 Then
                    rtbOutput.Text = genotypes.ThetaWCPairwiseToString()
                    rtbInput.Text = ThetaTree.BranchesToString()
                    ThetaTree.MakeTreeViewFile(fnTree & "Theta4.tre", "")
                    DaTree.MakeTreeViewFile(fnTree & "Da4.tre", "")
                    DsTree.MakeTreeViewFile(fnTree & "Ds4.tre", "")
                End If
                ' The "32" files are likewise rewritten on every outer pass and end with the data
                ' of the twelfth pass.
                If NInds = 32 Then
                    ThetaTree.MakeTreeViewFile(fnTree & "Theta32.tre", "")
                    DaTree.MakeTreeViewFile(fnTree & "Da32.tre", "")
                    DsTree.MakeTreeViewFile(fnTree & "Ds32.tre", "")
                End If
                If NInds = 2000 Then
                    rtbOutput.Text = genotypes.ThetaWCPairwiseToString()
                    rtbInput.Text = ThetaTree.BranchesToString()
                    ThetaTree.MakeTreeViewFile(fnTree & "Theta2000.tre", "")
                    DaTree.MakeTreeViewFile(fnTree & "Da2000.tre", "")
                    DsTree.MakeTreeViewFile(fnTree & "Ds2000.tre", "")
                End If

            Next j
            ' One beep per outer pass, so a full run beeps 12 times.
            Beep()
        Next i
    End Sub

    ''' <summary>
    ''' Compares four distances by how well each one reproduces a known ratio of split times. Three
    ''' populations are simulated on a ladder tree, and the observed distance ratio is scored
    ''' against the reference ratio. The distance with the strictly smallest score is flagged best,
    ''' and four rows per simulation go to the chosen file.
    ''' </summary>
    Private Sub SampleSizeVsNLociToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
          SampleSizeVsNLociToolStripMenuItem.Click

        Dim EvolModel As String = "SSM"

        Dim NL, NI As Integer
        Dim Times_Str As String
        Dim DateTimeStr As String
        Dim dd As Double(,)
        Dim curNL, curNI, ComparisonInd, SplitTime1, SplitTime2 As Integer
        Dim mu As Double

        Dim DaBest, DcBest, DsBest As Integer

        Dim nReps As Integer
        Dim Da, Dc, Ds As Double(,)
        Dim IsoHist As CIsolationHistory
        Dim Genotypes As CGenotypesInSamples
        Dim DaValue As Double
        Dim DcValue As Double
        Dim DsValue As Double
        Dim ThetaBest As Integer
        Dim FileName As String


        ' EvolModel is fixed at "SSM" above, so mu is 0.0015 here; the other two branches apply
        ' only if the model string is changed.
        If EvolModel = "SSM" Then mu = 0.0015
        If EvolModel = "IAM" Then mu = 0.0005
        If EvolModel = "K_IAM" Then mu = 2

        IsoHist = New CIsolationHistory

        ' Cancelling the dialog returns "" and ends the handler before the header row is written.
        FileName = FileProcedures.Files_GetFileNameToSaveAs("Text File | *.txt", "Name of File to Create")
        If FileName = "" Then Exit Sub

        FileProcedures.Files_WriteToFile(FileName, "RunID" & vbTab & _
                          "Model" & vbTab & _
                           "Mutation" & vbTab & _
                           "NLoci" & vbTab & _
                           "NInds" & vbTab & "Distance" & vbTab & _
                           "D12" & vbTab & "D13" & vbTab & _
                           "Error" & vbTab & _
                           "Best" & _
                           vbCrLf)

        ' Now is captured once, so every row of the run carries the same timestamp in its RunID
        ' column.
        DateTimeStr = Now()

        For nReps = 1 To 10000

            For ComparisonInd = 1 To 3
                ' The three comparisons use split-time pairs (25, 100), (100, 400) and (400,
                ' 1600); each pair is a fourfold step.
                Select Case ComparisonInd

                    Case 1
                        SplitTime1 = 25
                        SplitTime2 = 100
                    Case 2
                        SplitTime1 = 100
                        SplitTime2 = 400
                    Case 3
                        SplitTime1 = 400
                        SplitTime2 = 1600
                End Select

                Times_Str = SplitTime1 & "-" & SplitTime2

                ' Reference matrix of split times between the three populations. The scores below
                ' read only dd(0,1) and dd(0,2), whose ratio is 4 in every comparison (100/25,
                ' 400/100, 1600/400).
                dd = New Double(2, 2) {}

                dd(0, 1) = SplitTime1
                dd(1, 0) = SplitTime1
                dd(0, 2) = SplitTime2
                dd(0, 2) = SplitTime2
                dd(1, 2) = SplitTime2
                dd(2, 1) = SplitTime2

                For curNL = 1 To 8
                    ' curNL 1 to 7 gives 2, 4, 8, 16, 32, 64 and 128 loci; curNL 8 gives 1024
                    ' instead of 256.
                    NL = CInt(Math.Pow(2, curNL))
                    If curNL = 8 Then NL = 1024

                    For curNI = 1 To 8

                        ' Sample sizes per population double from 2 up to 256.
                        NI = CInt(Math.Pow(2, curNI))


                        ' With 1024 loci, only sample sizes 2, 4 and 8 are simulated, so each
                        ' comparison runs 7 x 8 + 3 = 59 locus and sample-size combinations per
                        ' replicate.
                        If NL = 1024 And NI > 8 Then GoTo SkipPOP

                        ' All three populations get the same sample size NI, and the two split
                        ' times of the current comparison are passed in.
                        IsoHist.MakeIsoHist_PerfectLadderTree(3, 2000, NL, New Integer() {NI, NI, NI}, EvolModel, mu, New Integer() {SplitTime1, SplitTime2})
                        Genotypes = New CGenotypesInSamples
                        Genotypes.SimulateCoalescentData_Isolation(IsoHist)

                        'Da
                        Da = Genotypes.Da()
                        ' The score is exp(|ln(observed ratio / reference ratio)|), where the
                        ' observed ratio is Da(2,0)/Da(2,1). The score is at least 1, and it is
                        ' exactly 1 when the ratio matches 4. For example, 0.8/0.25 = 3.2, 3.2/4 =
                        ' 0.8, |ln 0.8| = 0.223, and the score is 1.25. A ratio of 5 gives the
                        ' same 1.25.
                        DaValue = Math.Abs(Math.Log((Da(2, 0) / Da(2, 1)) / (dd(0, 2) / dd(0, 1))))
                        DaValue = Math.Exp(DaValue)

                        'Dc
                        Dc = Genotypes.Dc()
                        ' Dc is scored the same way from Dc(2,0) and Dc(2,1).
                        DcValue = Math.Abs(Math.Log((Dc(2, 0) / Dc(2, 1)) / (dd(0, 2) / dd(0, 1))))
                        DcValue = Math.Exp(DcValue)

                        'theta
                        Dim theta As Double(,) = Genotypes.ThetaWCPairwise()
                        ' Theta is scored in the same way from the pairwise theta matrix.
                        Dim ThetaValue As Double = Math.Abs(Math.Log((theta(2, 0) / theta(2, 1)) / (dd(0, 2) / dd(0, 1))))
                        ThetaValue = Math.Exp(ThetaValue)
                        ' A NaN score, such as one that comes from a 0/0 ratio, becomes 9999 so
                        ' that the comparisons below work with a number. Only the theta and Ds
                        ' scores get this replacement; Da and Dc scores are used as computed.
                        If Double.IsNaN(ThetaValue) Then
                            ThetaValue = 9999
                        End If

                        'Ds
                        Ds = Genotypes.Ds()
                        DsValue = Math.Abs(Math.Log((Ds(2, 0) / Ds(2, 1)) / (dd(0, 2) / dd(0, 1))))
                        DsValue = Math.Exp(DsValue)
                        If Double.IsNaN(DsValue) Then
                            DsValue = 9999
                        End If

                        ' A distance is flagged best only when its score is strictly below all
                        ' three others. For example, if Da and Dc both score 1.1 and are lowest,
                        ' neither is flagged, and at most one of the four flags can be 1.
                        If (DaValue < DcValue) And (DaValue < DsValue) And (DaValue < ThetaValue) Then
                            DaBest = 1
                        Else
                            DaBest = 0
                        End If
                        If (DcValue < DaValue) And (DcValue < DsValue) And (DcValue < ThetaValue) Then
                            DcBest = 1
                        Else
                            DcBest = 0
                        End If
                        If (DsValue < DaValue) And (DsValue < DcValue) And (DsValue < ThetaValue) Then
                            DsBest = 1
                        Else
                            DsBest = 0
                        End If
                        If (ThetaValue < DaValue) And (ThetaValue < DcValue) And (ThetaValue < DsValue) Then
                            ThetaBest = 1
                        Else
                            ThetaBest = 0
                        End If


                        ' Da
                        FileProcedures.Files_WriteToFile(FileName, DateTimeStr & vbTab & _
                                                            Times_Str & vbTab & _
                                                            EvolModel & vbTab & _
                                                            NL & vbTab & _
                                                            NI & vbTab & _
                                                            "Da" & vbTab & _
                                                            Format(Da(2, 1), "0.000000") & vbTab & _
                                                            Format(Da(2, 0), "0.000000") & vbTab & _
                                                            Format(DaValue, "0.000000") & vbTab & _
                                                            DaBest & _
                                                            vbCrLf)

                        ' Dc
                        FileProcedures.Files_WriteToFile(FileName, DateTimeStr & vbTab & _
                                                            Times_Str & vbTab & _
                                                            EvolModel & vbTab & _
                                                            NL & vbTab & _
                                                            NI & vbTab & _
                                                            "Dc" & vbTab & _
                                                            Format(Dc(2, 1), "0.000000") & vbTab & _
                                                            Format(Dc(2, 0), "0.000000") & vbTab & _
                                                            Format(DcValue, "0.000000") & vbTab & _
                                                            DcBest & _
                                                            vbCrLf)

                        ' Ds
                        FileProcedures.Files_WriteToFile(FileName, DateTimeStr & vbTab & _
                                                            Times_Str & vbTab & _
                                                            EvolModel & vbTab & _
                                                            NL & vbTab & _
                                                            NI & vbTab & _
                                                            "Ds" & vbTab & _
                                                            Format(Ds(2, 1), "0.000000") & vbTab & _
                                                            Format(Ds(2, 0), "0.000000") & vbTab & _
                                                            Format(DsValue, "0.000000") & vbTab & _
                                                            DsBest & _
                                                            vbCrLf)

                        ' theta
                        FileProcedures.Files_WriteToFile(FileName, DateTimeStr & vbTab & _
                        Times_Str & vbTab & _
                        EvolModel & vbTab & _
                        NL & vbTab & _
                        NI & vbTab & _
                        "theta" & vbTab & _
                        Format(theta(2, 1), "0.000000") & vbTab & _
                        Format(theta(2, 0), "0.000000") & vbTab & _
                        Format(ThetaValue, "0.000000") & vbTab & _
                        ThetaBest & _
                        vbCrLf)
' Jump target for the skipped 1024-locus runs; it sits just before Next curNI, so the loop moves
' on to the next sample size without writing rows.
SkipPOP:
                    Next curNI
                Next curNL
            Next ComparisonInd
        Next nReps

    End Sub

    ''' <summary>
    ''' Writes one worked example of how Da relates to split time. An 8-by-8 reference matrix of
    ''' split times for a perfect bifurcating tree is built and one data set is simulated. Each Da
    ''' value is listed beside its split time, and the Pearson correlation follows.
    ''' </summary>
    Private Sub ViewSingleExampleOfCorrelationToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewSingleExampleOfCorrelationToolStripMenuItem.Click

        Dim Da As Double(,)
        Dim R As Double
        Dim SumX, SumY, SumXX, SumYY, SumXY As Double
        Dim NPairs As Integer
        Dim theta As Double(,)
        Dim IsoHist As New CIsolationHistory


        Dim FileName As String

        ' The desktop log is cleared and given a header, but this handler's pairs and R go to the
        ' file chosen below.
        FileProcedures.ClearDesktopLog()
        FileProcedures.WriteToDesktopLog("NInds" + vbTab + "%Terminal_Da" + vbTab + "%Terminal_theta" + vbCrLf)

        FileName = FileProcedures.Files_GetFileNameToSaveAs("Text File | *.txt", "Name of File to Create")
        If FileName = "" Then Exit Sub

        Dim SplitTime1, SplitTime2 As Integer
        Dim Times_Str As String

        SplitTime1 = 25
        SplitTime2 = 100
        Dim SplitTime3 As Integer = 400
        Dim r1, c1, r2, c2 As Integer

        Times_Str = SplitTime1 & "-" & SplitTime2 & "-" & SplitTime3

        ' Sibling pairs (0,1), (2,3), (4,5) and (6,7) get 25. Pairs within each half of four, such
        ' as (0,2) and (5,7), get 100. Every pair across the two halves gets 400. Only the upper
        ' triangle is set here.
        theta = New Double(7, 7) {}
        theta(0, 1) = SplitTime1
        theta(0, 2) = SplitTime2
        theta(0, 3) = SplitTime2
        theta(0, 4) = SplitTime3
        theta(0, 5) = SplitTime3
        theta(0, 6) = SplitTime3
        theta(0, 7) = SplitTime3
        theta(1, 2) = SplitTime2
        theta(1, 3) = SplitTime2
        theta(1, 4) = SplitTime3
        theta(1, 5) = SplitTime3
        theta(1, 6) = SplitTime3
        theta(1, 7) = SplitTime3
        theta(2, 3) = SplitTime1
        theta(2, 4) = SplitTime3
        theta(2, 5) = SplitTime3
        theta(2, 6) = SplitTime3
        theta(2, 7) = SplitTime3
        theta(3, 4) = SplitTime3
        theta(3, 5) = SplitTime3
        theta(3, 6) = SplitTime3
        theta(3, 7) = SplitTime3
        theta(4, 5) = SplitTime1
        theta(4, 6) = SplitTime2
        theta(4, 7) = SplitTime2
        theta(5, 6) = SplitTime2
        theta(5, 7) = SplitTime2
        theta(6, 7) = SplitTime1
        ' Mirrors the upper triangle into the lower one, because the output loop below reads the
        ' lower triangle.
        For r1 = 0 To 7
            For c1 = r1 + 1 To 7
                theta(c1, r1) = theta(r1, c1)
            Next c1
        Next r1

        Dim NLoci As Integer = 1000
        Dim NInds As Integer = 4
        ' 1000 loci, with 2 * NInds = 8 passed as the sample argument, and the three split times
        ' 25, 100 and 400.
        IsoHist.MakeIsoHist_PerfectBifurcatingTree(8, 2000, NLoci, 2 * NInds, "IAM", 0.0005, New Integer() {SplitTime1, SplitTime2, SplitTime3})

        Dim Genotypes As New CGenotypesInSamples
        Genotypes.SimulateCoalescentData_Isolation(IsoHist)

        Da = Genotypes.Da()
        FileProcedures.Files_WriteToFile(FileName, "Da" & vbCrLf)
        ' Walks the 28 lower-triangle pairs of 8 populations; the sums start at zero as local
        ' Doubles and pick up each Da value (x) and split time (y).
        For r2 = 0 To 7
            For c2 = 0 To r2 - 1
                FileProcedures.Files_WriteToFile(FileName, Da(r2, c2) & vbTab & theta(r2, c2) & vbCrLf)
                NPairs = NPairs + 1
                SumX = SumX + Da(r2, c2) : SumY = SumY + theta(r2, c2)
                SumXX = SumXX + Da(r2, c2) ^ 2 : SumYY = SumYY + theta(r2, c2) ^ 2
                SumXY = SumXY + Da(r2, c2) * theta(r2, c2)
            Next c2
        Next r2
        ' Pearson's correlation coefficient of the pairs written above
        R = (NPairs * SumXY - SumX * SumY) / Math.Sqrt((NPairs * SumXX - SumX ^ 2) * (NPairs * SumYY - SumY ^ 2))

        ' If every Da value is equal, both the numerator and the denominator of R are 0, and R is
        ' written as NaN.
        FileProcedures.Files_WriteToFile(FileName, "R = " & R & vbCrLf)

        FileProcedures.Files_WriteToFile(FileName, vbCrLf & vbCrLf)

    End Sub

    ''' <summary>
    ''' Scores how well four distances reproduce ratios of split times in an 8-population ladder.
    ''' Each simulation picks three distinct populations at random. Each distance is scored by how
    ''' far its ratio for those three populations is from the reference ratio. The strictly lowest
    ''' score is flagged best, and four rows are written to the chosen file.
    ''' </summary>
    Private Sub NeiTestToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NeiTestToolStripMenuItem.Click

        Dim EvolModel As String = "SSM"

        Dim dd As Double(,)
        Dim DaBest, DcBest, DsBest, ThetaBest As Integer
        Dim nReps As Integer
        Dim Da, Dc, Ds, theta As Double(,)
        Dim DaValue As Double
        Dim DcValue As Double
        Dim DsValue As Double
        Dim ThetaValue As Double
        Dim mu As Double
        Dim isoHist As CIsolationHistory
        Dim FileName As String
        Dim TimeStep As Integer
        Dim comparison As String
        Dim currentDateTime As String

        Dim c1 As Integer
        Dim r2 As Integer

        ' As in the handler above, EvolModel is fixed at "SSM", so mu is 0.0015.
        If EvolModel = "SSM" Then mu = 0.0015
        If EvolModel = "IAM" Then mu = 0.0005
        If EvolModel = "K_IAM" Then mu = 2

        isoHist = New CIsolationHistory

        FileProcedures.ClearDesktopLog()
        FileProcedures.WriteToDesktopLog("NInds" + vbTab + "%Terminal_Da" + vbTab + "%Terminal_theta" + vbCrLf)

        ' Cancelling returns "" and ends the handler; at that point the desktop log has already
        ' been cleared and given its header.
        FileName = FileProcedures.Files_GetFileNameToSaveAs("Text File | *.txt", "Name of File to Create")
        If FileName = "" Then Exit Sub
        FileProcedures.Files_WriteToFile(FileName, "RunID" & vbTab & "Comment" & vbTab & _
                                                    "Model" & vbTab & _
                                                    "Mutation" & vbTab & _
                                                    "NLoci" & vbTab & _
                                                    "NInds" & vbTab & "Distance" & vbTab & _
                                                    "Error" & vbTab & _
                                                    "Best" & _
                                                    vbCrLf)

        ' The step of 200 sets all seven split times (200 to 1400), and the "a=200" label goes
        ' into the comparison column of every row.
        TimeStep = 200
        comparison = "a=" & TimeStep
        Dim Time1 As Integer = TimeStep, Time2 As Integer = 2 * TimeStep
        Dim Time3 As Integer = 3 * TimeStep, Time4 As Integer = 4 * TimeStep
        Dim Time5 As Integer = 5 * TimeStep, Time6 As Integer = 6 * TimeStep
        Dim Time7 As Integer = 7 * TimeStep
        ' Ladder-shaped reference matrix. Population 0 is 7*TimeStep = 1400 from every other
        ' population, population 1 is 1200 from 2..7, and so on down to (6,7) = 200. Only the
        ' upper triangle is filled here.
        dd = New Double(7, 7) {}

        dd(0, 1) = Time7
        dd(0, 2) = Time7
        dd(0, 3) = Time7
        dd(0, 4) = Time7
        dd(0, 5) = Time7
        dd(0, 6) = Time7
        dd(0, 7) = Time7
        dd(1, 2) = Time6
        dd(1, 3) = Time6
        dd(1, 4) = Time6
        dd(1, 5) = Time6
        dd(1, 6) = Time6
        dd(1, 7) = Time6
        dd(2, 3) = Time5
        dd(2, 4) = Time5
        dd(2, 5) = Time5
        dd(2, 6) = Time5
        dd(2, 7) = Time5
        dd(3, 4) = Time4
        dd(3, 5) = Time4
        dd(3, 6) = Time4
        dd(3, 7) = Time4
        dd(4, 5) = Time3
        dd(4, 6) = Time3
        dd(4, 7) = Time3
        dd(5, 6) = Time2
        dd(5, 7) = Time2
        dd(6, 7) = Time1
        ' Mirrors the upper triangle into the lower one, so dd(i,j) is correct for any order of
        ' the randomly chosen indices.
        For r2 = 0 To 7

            For c1 = r2 + 1 To 7

                dd(c1, r2) = dd(r2, c1)

            Next

        Next
        ' Captured once, so every row of the run shares this RunID.
        currentDateTime = Now()

        Dim i, NIndsSim, toNl, NL As Integer
        Dim firstItem, secondItem, thirdItem As Integer
        Dim Genotypes As CGenotypesInSamples
        Dim DaTree, DcTree, DsTree, ThetaTree As UnrootedTree
        Dim DaFitted, DcFitted, DsFitted, ThetaFitted As Double(,)

        ' 1000 replicates x 7 sample sizes x 6 locus counts gives up to 42000 simulations; each
        ' one that is not skipped writes four rows.
        For nReps = 1 To 1000
            For i = 2 To 8
                ' Sample sizes per population are 4, 8, 16, 32, 64, 128 and 256.
                NIndsSim = CInt(Math.Pow(2, i))

                For toNl = 2 To 7

                    ' Locus counts are 4, 8, 16, 32, 64 and 128.
                    NL = CInt(Math.Pow(2, toNl))
                    ' The flags are reset for each combination because the tests below only set a
                    ' flag to 1 and never back to 0.
                    DaBest = 0
                    DcBest = 0
                    DsBest = 0
                    ThetaBest = 0

                    ' All eight populations get the same sample size, and the seven split times
                    ' are passed from Time1 to Time7.
                    isoHist.MakeIsoHist_PerfectLadderTree(8, 2000, NL, New Integer() {NIndsSim, NIndsSim, NIndsSim, NIndsSim, NIndsSim, NIndsSim, NIndsSim, NIndsSim}, EvolModel, mu, New Integer() {Time1, Time2, Time3, Time4, Time5, Time6, Time7})
                    Genotypes = New CGenotypesInSamples
                    Genotypes.SimulateCoalescentData_Isolation(isoHist)

                    ' Draws three distinct population indices by redrawing: the second is redrawn
                    ' until it differs from the first, and the third until it differs from both.
                    firstItem = RandomNumbers.RandomInteger(0, 7)
                    Do
                        secondItem = RandomNumbers.RandomInteger(0, 7)
                    Loop While secondItem = firstItem

                    Do
                        thirdItem = RandomNumbers.RandomInteger(0, 7)
                    Loop While (thirdItem = firstItem) OrElse (thirdItem = secondItem)

                    'Ds
                    Ds = Genotypes.Ds()
                    DsTree = New UnrootedTree
                    DsTree.UseDataFromArrays(Genotypes.PopIDs, Ds)
                    ' If the NJ build returns False, the whole combination is skipped and no rows
                    ' are written; the Dc check works the same way, but the Da build's return
                    ' value is not checked.
                    If Not DsTree.MakeTreeNJ(False) Then
                        GoTo skippopcalculation
                    End If
                    DsFitted = DsTree.FittedDistances()

                    ' The score is exp(|ln(reference ratio / distance ratio)|). For example, with
                    ' first 5, second 6 and third 4, the reference ratio is 400/600 = 0.667. If
                    ' Ds(5,6) = 0.3 and Ds(5,4) = 0.5, the distance ratio is 0.6, and the score is
                    ' 0.667/0.6 = 1.11.
                    DsValue = Math.Exp(Math.Abs(Math.Log((dd(firstItem, secondItem) / dd(firstItem, thirdItem)) / (Ds(firstItem, secondItem) / Ds(firstItem, thirdItem)))))
                    ' A NaN or infinite Ds or theta score skips the combination; the Dc and Da
                    ' scores are not checked this way.
                    If Double.IsNaN(DsValue) Then
                        GoTo skippopcalculation
                    End If
                    If Double.IsInfinity(DsValue) Then
                        GoTo skippopcalculation
                    End If

                    'Theta
                    theta = Genotypes.ThetaWCPairwise()
                    ThetaTree = New UnrootedTree
                    ThetaTree.UseDataFromArrays(Genotypes.PopIDs, theta)
                    If Not ThetaTree.MakeTreeNJ(False) Then
                        GoTo skippopcalculation
                    End If
                    ThetaFitted = ThetaTree.FittedDistances()
                    ThetaValue = AvgRelError(dd, ThetaFitted)
                    ' The theta score is computed from the pairwise theta matrix for the same
                    ' three populations, in the same way as Ds.
                    ThetaValue = Math.Exp(Math.Abs(Math.Log((dd(firstItem, secondItem) / dd(firstItem, thirdItem)) / (theta(firstItem, secondItem) / theta(firstItem, thirdItem)))))
                    If Double.IsNaN(ThetaValue) Then
                        GoTo skippopcalculation
                    End If
                    If Double.IsInfinity(ThetaValue) Then
                        GoTo skippopcalculation
                    End If

                    'Dc
                    Dc = Genotypes.Dc()
                    DcTree = New UnrootedTree
                    DcTree.UseDataFromArrays(Genotypes.PopIDs, Dc)
                    If Not DcTree.MakeTreeNJ(False) Then
                        GoTo skippopcalculation
                    End If
                    DcFitted = DcTree.FittedDistances()

                    DcValue = Math.Exp(Math.Abs(Math.Log((dd(firstItem, secondItem) / dd(firstItem, thirdItem)) / (Dc(firstItem, secondItem) / Dc(firstItem, thirdItem)))))

                    'Da
                    Da = Genotypes.Da()
                    DaTree = New UnrootedTree
                    DaTree.UseDataFromArrays(Genotypes.PopIDs, Da)
                    DaTree.MakeTreeNJ(False)
                    DaFitted = DaTree.FittedDistances()

                    DaValue = Math.Exp(Math.Abs(Math.Log((dd(firstItem, secondItem) / dd(firstItem, thirdItem)) / (Da(firstItem, secondItem) / Da(firstItem, thirdItem)))))


                    ' As before, a flag is set only for a score strictly below the other three, so
                    ' ties leave every flag at 0.
                    If (DaValue < DcValue) And (DaValue < DsValue) And (DaValue < ThetaValue) Then
                        DaBest = 1
                    End If
                    If (DcValue < DaValue) And (DcValue < DsValue) And (DcValue < ThetaValue) Then
                        DcBest = 1
                    End If
                    If (DsValue < DaValue) And (DsValue < DcValue) And (DsValue < ThetaValue) Then
                        DsBest = 1
                    End If
                    If (ThetaValue < DaValue) And (ThetaValue < DcValue) And (ThetaValue < DsValue) Then
                        ThetaBest = 1
                    End If

                    ' Da
                    FileProcedures.Files_WriteToFile(FileName, currentDateTime & vbTab & "Random3" & vbTab & comparison & vbTab & EvolModel & vbTab & _
                                                                NL & vbTab & _
                                                                NIndsSim & vbTab & _
                                                                "Da" & vbTab & _
                                                                Format(DaValue, "0.000000") & vbTab & _
                                                                DaBest & vbCrLf)

                    ' Dc
                    FileProcedures.Files_WriteToFile(FileName, currentDateTime & vbTab & "Random3" & vbTab & comparison & vbTab & EvolModel & vbTab & _
                                                        NL & vbTab & _
                                                        NIndsSim & vbTab & _
                                                        "Dc" & vbTab & _
                                                        Format(DcValue, "0.000000") & vbTab & _
                                                        DcBest & vbCrLf)


                    ' Ds
                    FileProcedures.Files_WriteToFile(FileName, currentDateTime & vbTab & "Random3" & vbTab & comparison & vbTab & EvolModel & vbTab & _
                                                        NL & vbTab & _
                                                        NIndsSim & vbTab & _
                                                        "Ds" & vbTab & _
                                                        Format(DsValue, "0.000000") & vbTab & _
                                                        DsBest & vbCrLf)

                    ' theta
                    FileProcedures.Files_WriteToFile(FileName, currentDateTime & vbTab & "Random3" & vbTab & comparison & vbTab & EvolModel & vbTab & _
                         NL & vbTab & _
                         NIndsSim & vbTab & _
                         "Theta" & vbTab & _
                         Format(ThetaValue, "0.000000") & vbTab & _
                         ThetaBest & vbCrLf)

' Jump target for skipped combinations; it sits just before Next toNl, so the loop continues with
' the next locus count.
skippopcalculation:

                Next toNl
            Next i
        Next nReps

    End Sub
    ''' <summary>
    ''' Averages the log ratio error over all triples of populations and returns its exponential, a
    ''' geometric-mean error that is at least 1 and equals 1 when every estimated ratio matches the
    ''' actual one. For each triple, each member in turn serves as the row, and the other two give
    ''' the ratio compared. The arrays are only read.
    ''' </summary>
    Function AvgRelError(ByRef DActual As Double(,), ByRef DEst As Double(,)) As Double

        Dim AvgRelErr As Double
        Dim trio(2) As Integer
        Dim R1, C2, C3 As Integer
        Dim LastIndex As Integer
        Dim i As Integer

        ' Starting from {-1, -1, -1}, the loop relies on NextCombination to fill trio with each
        ' next combination and to set trio(0) back to -1 when none remain, which ends the loop.
        trio = New Integer() {-1, -1, -1}
        ' The highest row index, for example 7 for an 8-by-8 matrix.
        LastIndex = UBound(DActual, 1)

        Do
            Sorting.NextCombination(trio, LastIndex, 3)
            If (trio(0) = -1) Then Exit Do

            R1 = trio(0)
            C2 = trio(1)
            C3 = trio(2)
            ' One term is |ln((A(r,c2)/A(r,c3)) / (E(r,c2)/E(r,c3)))|. For example, an actual
            ' ratio of 2 against an estimated ratio of 1 adds ln 2 = 0.693.
            AvgRelErr += Math.Abs(Math.Log((DActual(R1, C2) / DActual(R1, C3)) / (DEst(R1, C2) / DEst(R1, C3))))

            R1 = trio(1)
            C2 = trio(0)
            C3 = trio(2)
            AvgRelErr += Math.Abs(Math.Log((DActual(R1, C2) / DActual(R1, C3)) / (DEst(R1, C2) / DEst(R1, C3))))

            R1 = trio(2)
            C2 = trio(0)
            C3 = trio(1)
            AvgRelErr += Math.Abs(Math.Log((DActual(R1, C2) / DActual(R1, C3)) / (DEst(R1, C2) / DEst(R1, C3))))

            ' Three terms are added per triple, so i counts terms, not triples.
            i += 3
        Loop
        ' If no triple is produced, i is 0 and 0/0 gives NaN, which the Exp below returns
        ' unchanged.
        AvgRelErr /= i
        AvgRelError = Math.Exp(AvgRelErr)
    End Function
    Private Sub BootstrapSupportForBranchesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub EstimateBootstrapSupportForBranchesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)


    End Sub

    Private Sub CalculateMatrixOfFittedDistancesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Me.Update()

    End Sub

    Private Sub EstimateBootstrapSupportForBranchesToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub CalculateMatrixOfFittedDistancesToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Update()

    End Sub
    ''' <summary>
    ''' Compares mean Ds within two groups of populations and between them, then logs the same three
    ''' means for 10000 bootstrap replicates over loci. Populations 0 to 7 form the first group and
    ''' 8 to 16 the second, so the data must hold at least 17 populations.
    ''' </summary>
    Private Sub WCTMISVsCLAToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles WCTMISVsCLAToolStripMenuItem.Click
        If mGenepop Is Nothing Then
            MessageBox.Show("You need to open some data first.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim Ds As Double(,) = mGenepop.Ds()
        Dim DsWithinCLA As Double
        Dim DsWithinMIS As Double
        Dim DsBetweenCLAAndMIS As Double
        Dim DsWithinCLA_Bootstrapped As Double
        Dim DsWithinMIS_Bootstrapped As Double
        Dim DsBetweenCLAAndMIS_Bootstrapped As Double
        Dim R1, C2 As Integer
        Dim n As Integer
        Dim Genotypes As CGenotypesInSamples
        Dim DsBootstrapped As Double(,)
        Dim p As Integer

        FileProcedures.ClearDesktopLog()

        ' within CLA
        n = 0
        ' Upper-triangle pairs among populations 0 to 7: n ends at 28.
        For R1 = 0 To 6
            For C2 = R1 + 1 To 7
                n += 1
                DsWithinCLA += Ds(R1, C2)

            Next C2
        Next R1
        DsWithinCLA /= n


        ' within MIS
        n = 0
        ' Upper-triangle pairs among populations 8 to 16: n ends at 36.
        For R1 = 8 To 15
            For C2 = R1 + 1 To 16
                n += 1
                DsWithinMIS += Ds(R1, C2)

            Next C2
        Next R1
        DsWithinMIS /= n

        ' between CLA and MIS
        n = 0
        ' Every pairing of a first-group population with a second-group population: n ends at 8 x
        ' 9 = 72.
        For R1 = 0 To 7
            For C2 = 8 To 16
                n += 1
                DsBetweenCLAAndMIS += Ds(R1, C2)

            Next C2
        Next R1
        DsBetweenCLAAndMIS /= n

        ' the experiment
        For p = 1 To 10000

            ' bootstrap
            Genotypes = New CGenotypesInSamples
            ' Each replicate fills a new genotype object from mGenepop, so every replicate starts
            ' from the loaded data.
            Genotypes.BootstrapOverLoci(mGenepop)

            ' find Ds
            DsBootstrapped = Genotypes.Ds()

            ' The bootstrapped sums are reset each replicate because they accumulate with +=.
            n = 0
            DsWithinCLA_Bootstrapped = 0
            For R1 = 0 To 6
                For C2 = R1 + 1 To 7
                    n += 1
                    DsWithinCLA_Bootstrapped += DsBootstrapped(R1, C2)

                Next C2
            Next R1
            DsWithinCLA_Bootstrapped /= n


            ' within MIS
            n = 0
            DsWithinMIS_Bootstrapped = 0
            For R1 = 8 To 15
                For C2 = R1 + 1 To 16
                    n += 1
                    DsWithinMIS_Bootstrapped += DsBootstrapped(R1, C2)

                Next C2
            Next R1
            DsWithinMIS_Bootstrapped /= n

            ' between CLA and MIS
            n = 0
            DsBetweenCLAAndMIS_Bootstrapped = 0
            For R1 = 0 To 7
                For C2 = 8 To 16
                    n += 1
                    DsBetweenCLAAndMIS_Bootstrapped += DsBootstrapped(R1, C2)

                Next C2
            Next R1
            DsBetweenCLAAndMIS_Bootstrapped /= n

            ' One row per replicate, 10000 in all: within the first group, within the second
            ' group, and between the groups.
            FileProcedures.WriteToDesktopLog(DsWithinCLA_Bootstrapped & vbTab & DsWithinMIS_Bootstrapped & vbTab & DsBetweenCLAAndMIS_Bootstrapped & vbCrLf)

        Next p
        Beep()

    End Sub

    Private Sub MakeTreeviewFileOfBootstrappedTreesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Builds a tree from the user's chosen distance and algorithm, stores it in mTree, and writes
    ''' it as a tree view file titled with both choices.
    ''' </summary>
    Private Sub MakeATreeviewFileOfTheTreeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MakeATreeviewFileOfTheTreeToolStripMenuItem.Click

        Dim GDist As Double(,)
        Dim FileToSaveTo As String
        Dim Title As String
        Dim TreeAlgorithm As String

        Me.Update()
        If mGenepop Is Nothing Then
            MessageBox.Show("You need to open some data first.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Get a genetic distance and build the tree
        Dim SelectedDistanceID As PopulationGenetics.GeneticDistanceID
        SelectedDistanceID = PopulationGenetics.DistanceIDSelectedByUser()
        ' No selection and the _Future3 and _Future4 IDs all end the handler silently, before any
        ' distance is computed.
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID.NoneSelected Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future3 Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future4 Then
            Exit Sub
        End If
        GDist = mGenepop.GeneticDistance(SelectedDistanceID)

        ' Get the tree building algorithm from the user
        ' and build the tree
        Dim frmTreeAlgorithm As New frmChooseTreeBuildingAlgorithm
        frmTreeAlgorithm.ShowDialog()
        TreeAlgorithm = frmTreeAlgorithm.TreeAlgorithm
        ' mTree is replaced before the algorithm check, so a Case Else exit leaves it as the new
        ' object given the distances but with neither build method called.
        mTree = New UnrootedTree
        mTree.UseDataFromArrays(mGenepop.PopIDs, GDist)
        ' build a tree from the distance matrix using the user's chosen algorithm
        Select Case TreeAlgorithm
            Case "NJ"
                mTree.MakeTreeNJ(False)
            Case "UPGMA"
                mTree.MakeTreeUPGMA()
            Case Else
                ' something went wrong
                Exit Sub
        End Select

        ' Cancelling here leaves the newly built tree in mTree even though no file is written.
        FileToSaveTo = FileProcedures.Files_GetFileNameToSaveAs("Tree view file | .tre", "Name of File to Create")
        If FileToSaveTo = "" Then
            Exit Sub
        End If
        Me.Update()

        ' For example, the distance's name joined to "NJ" or "UPGMA" with an underscore.
        Title = PopulationGenetics.DistanceIDToString(SelectedDistanceID) + "_" + TreeAlgorithm
        mTree.MakeTreeViewFile(FileToSaveTo, Title)

        MessageBox.Show("Done.", "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.None)
    End Sub

    ''' <summary>
    ''' Repeats 10000 simulations of four populations with split times 100 and 3200, with every
    ''' population flagged for ascertainment. Each simulation takes Ds from population 0 to
    ''' population 1 and to population 3, and logs log2 of their ratio.
    ''' </summary>
    Private Sub SimulateBiasedSNPsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
            SimulateBiasedSNPsToolStripMenuItem.Click

        ' A fixed label written as the first column of every row.
        Dim folder As String = "SinglePopAsc"
        Dim i As Integer
        Dim NGenesPerSample As Integer = 32

        Dim d12, d14 As Double
        Dim avgS As Double
        Dim Db As Double(,)
        Dim ih As CIsolationHistory
        Dim genotypes As CGenotypesInSamples
        Dim SplitTimes As Integer() = New Integer() {100, 3200}


        ' to test absolute ascertainment bias
        Dim ascer As Boolean() = New Boolean() {True, True, True, True}

        FileProcedures.ClearDesktopLog()
        For i = 1 To 10000

            ih = New CIsolationHistory
            ih.AscertainmentPops = ascer
            ' Four populations with NGenesPerSample per sample and the "SNP_ASC" model. SplitTimes
            ' supplies the two values {100, 3200}.
            ih.MakeIsoHist_PerfectBifurcatingTree(4, 2000, 96, NGenesPerSample, "SNP_ASC", 999, SplitTimes)

            genotypes = New CGenotypesInSamples
            genotypes.SimulateCoalescentData_Isolation(ih)
            Db = genotypes.Ds
            d12 = Db(0, 1)
            d14 = Db(0, 3)
            ' avgS is log base 2 of d14/d12. For example, d12 = 0.01 and d14 = 0.32 give a ratio
            ' of 32 and an avgS of 5, the same as log2(3200/100).
            avgS = Math.Log(d14 / d12) / Math.Log(2)  'or try max

            ' Rows with a NaN result, such as one from both distances being 0, are skipped; a zero
            ' d12 with a positive d14 gives infinity, and that row is still logged.
            If Not Double.IsNaN(avgS) Then
                FileProcedures.WriteToDesktopLog( _
                                                                            folder & vbTab & _
                                                                            d12 & vbTab & _
                                                                            d14 & vbTab & _
                                                                            avgS & vbCrLf)

                ' Both references are reassigned at the top of the next pass anyway, whichever
                ' path this pass took.
                ih = Nothing
                genotypes = Nothing
            End If

        Next

    End Sub

    Private Sub NeighborJoiningToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)


    End Sub

    ''' <summary>
    ''' Builds a tree from the chosen distance and algorithm into mTree and lists its branch lengths
    ''' on the Output tab under a short heading.
    ''' </summary>
    Private Sub ViewBranchLengthsInTreeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ViewBranchLengthsInTreeToolStripMenuItem.Click
        Dim GDist As Double(,)
        Dim TreeAlgorithm As String


        Me.Update()
        If mGenepop Is Nothing Then
            MessageBox.Show("You need to open some data first.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Get a genetic distance and build the tree
        Dim SelectedDistanceID As PopulationGenetics.GeneticDistanceID
        SelectedDistanceID = PopulationGenetics.DistanceIDSelectedByUser()

        ' "Working..." is shown before the selection checks, so a cancelled or excluded choice
        ' leaves that text on the Output tab.
        rtbOutput.Text = "Working..."
        tabsTreeFit.SelectedTab = tabOutput
        Me.Update()
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID.NoneSelected Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future3 Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future4 Then
            Exit Sub
        End If
        GDist = mGenepop.GeneticDistance(SelectedDistanceID)

        ' Get the tree building algorithm from the user
        ' and build the tree
        Dim frmTreeAlgorithmChooser As New frmChooseTreeBuildingAlgorithm
        frmTreeAlgorithmChooser.ShowDialog()
        TreeAlgorithm = frmTreeAlgorithmChooser.TreeAlgorithm
        ' As in the tree view handler, mTree is replaced before the algorithm check, so a Case
        ' Else exit leaves an unbuilt tree there and "Working..." on screen.
        mTree = New UnrootedTree
        mTree.UseDataFromArrays(mGenepop.PopIDs, GDist)
        ' build a tree from the distance matrix using the user's chosen algorithm
        Select Case TreeAlgorithm
            Case "NJ"
                mTree.MakeTreeNJ(False)
            Case "UPGMA"
                mTree.MakeTreeUPGMA()
            Case Else
                ' something went wrong
                Exit Sub
        End Select


        Dim strBuilder As New System.Text.StringBuilder


        ' Make a string for output
        strBuilder.Append("Branch lengths in tree" + vbCrLf)
        strBuilder.Append("Tree building algorithm: " + TreeAlgorithm + vbCrLf)
        strBuilder.Append("Genetic distance: " + PopulationGenetics.DistanceIDToString(SelectedDistanceID) + vbCrLf)
        strBuilder.AppendLine()
        strBuilder.AppendLine()

        ' The branch listing follows the heading and two blank lines.
        strBuilder.Append(mTree.BranchesToString())

        'Display the output
        rtbOutput.Text = strBuilder.ToString()
        tabsTreeFit.SelectedTab = tabOutput

    End Sub

    ''' <summary>
    ''' Builds a tree like the branch-length handler, then shows the observed and fitted distances
    ''' for it, with the same silent exits on excluded choices.
    ''' </summary>
    Private Sub CalculateR2ToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CalculateR2ToolStripMenuItem.Click
        Dim GDist As Double(,)
        Dim TreeAlgorithm As String

        Me.Update()
        If mGenepop Is Nothing Then
            MessageBox.Show("You need to open some data first.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If


        ' Get a genetic distance and build the tree
        Dim SelectedDistanceID As PopulationGenetics.GeneticDistanceID
        SelectedDistanceID = PopulationGenetics.DistanceIDSelectedByUser()

        rtbOutput.Text = "Working..."
        tabsTreeFit.SelectedTab = tabOutput
        Me.Update()
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID.NoneSelected Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future3 Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future4 Then
            Exit Sub
        End If
        GDist = mGenepop.GeneticDistance(SelectedDistanceID)

        ' Get the tree building algorithm from the user
        ' and build the tree
        Dim frmTreeAlgorithmChooser As New frmChooseTreeBuildingAlgorithm
        frmTreeAlgorithmChooser.ShowDialog()
        TreeAlgorithm = frmTreeAlgorithmChooser.TreeAlgorithm
        mTree = New UnrootedTree
        mTree.UseDataFromArrays(mGenepop.PopIDs, GDist)
        Me.Update()
        ' build a tree from the distance matrix using the user's chosen algorithm
        Select Case TreeAlgorithm
            Case "NJ"
                ' Build the tree
                mTree.MakeTreeNJ(False)
            Case "UPGMA"
                ' Build the tree
                mTree.MakeTreeUPGMA()
            Case Else
                ' something went wrong
                Exit Sub
        End Select


        Dim strBuilder As New System.Text.StringBuilder

        ' Make a string for output
        strBuilder.Append("Genetic distances OBSERVED in the data and FITTED in the tree" + vbCrLf)
        strBuilder.AppendLine()
        strBuilder.Append("Tree building algorithm: " + TreeAlgorithm + vbCrLf)
        strBuilder.Append("Genetic distance: " + PopulationGenetics.DistanceIDToString(SelectedDistanceID) + vbCrLf)
        strBuilder.AppendLine()
        strBuilder.AppendLine()
        ' The comparison text comes from the tree just built, so it always matches the distance
        ' and algorithm named in the heading.
        strBuilder.Append(mTree.ObsVsFittedDistances_ToString())

        'Display the output
        rtbOutput.Text = strBuilder.ToString()
        tabsTreeFit.SelectedTab = tabOutput

    End Sub

    ''' <summary>
    ''' Computes the chosen distance matrix and shows it as text; no tree is built, and mTree is
    ''' untouched.
    ''' </summary>
    Private Sub CalculateGeneticDistancesToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CalculateGeneticDistancesToolStripMenuItem.Click

        Dim GDist As Double(,)

        Me.Update()
        If mGenepop Is Nothing Then
            MessageBox.Show("You need to open some data first.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Get the genetic distance
        Dim SelectedDistanceID As PopulationGenetics.GeneticDistanceID
        SelectedDistanceID = PopulationGenetics.DistanceIDSelectedByUser()
        rtbOutput.Text = "Calculating..."
        tabsTreeFit.SelectedTab = tabOutput
        Me.Update()
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID.NoneSelected Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future3 Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future4 Then
            Exit Sub
        End If
        GDist = mGenepop.GeneticDistance(SelectedDistanceID)

        ' Make a string for output
        Dim strBuilder As New System.Text.StringBuilder
        strBuilder.Append("Genetic distance: " + PopulationGenetics.DistanceIDToString(SelectedDistanceID) + vbCrLf)
        strBuilder.AppendLine()
        ' False is passed as the second argument of GeneticDistanceMatrixToString.
        strBuilder.Append(mGenepop.GeneticDistanceMatrixToString(GDist, False))

        'Display the output
        rtbOutput.Text = strBuilder.ToString()
        tabsTreeFit.SelectedTab = tabOutput
    End Sub

    ''' <summary>
    ''' Builds a tree from the chosen distance and algorithm, asks for a bootstrap count, and shows
    ''' the bootstrap support text from mGenepop on the Output tab.
    ''' </summary>
    Private Sub EstimateBootstrapSupportForTheTreeToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EstimateBootstrapSupportForTheTreeToolStripMenuItem.Click
        Dim GDist As Double(,)
        Dim TreeAlgorithm As String
        Dim NBootstraps As Integer

        Me.Update()
        If mGenepop Is Nothing Then
            MessageBox.Show("You need to open some data first.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If


        ' Get a genetic distance and build the tree
        Dim SelectedDistanceID As PopulationGenetics.GeneticDistanceID
        SelectedDistanceID = PopulationGenetics.DistanceIDSelectedByUser()

        rtbOutput.Text = ""
        tabsTreeFit.SelectedTab = tabOutput
        Me.Update()
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID.NoneSelected Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future3 Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future4 Then
            Exit Sub
        End If
        GDist = mGenepop.GeneticDistance(SelectedDistanceID)

        ' Get the tree building algorithm from the user
        ' and build the tree
        Dim frmTreeAlgorithmChooser As New frmChooseTreeBuildingAlgorithm
        frmTreeAlgorithmChooser.ShowDialog()
        TreeAlgorithm = frmTreeAlgorithmChooser.TreeAlgorithm


        Try
            ' InputBox returns a string that is converted to Integer on assignment. Cancel returns
            ' "", and "" or any non-numeric text throws, which the Catch turns into a message and
            ' an exit. A count of zero or below is passed on as typed.
            NBootstraps = InputBox("How many bootstraps do you want to perform?")
        Catch

            MessageBox.Show("Unable to determine how many bootstraps you wanted to perform.")
            Exit Sub
        End Try
        rtbOutput.Text = "Bootstrapping..."
        Me.Update()

        ' The tree is built only after a valid count has been read, so a bad count leaves the
        ' previous mTree in place.
        mTree = New UnrootedTree
        mTree.UseDataFromArrays(mGenepop.PopIDs, GDist)

        ' build a tree from the distance matrix using the user's chosen algorithm
        Select Case TreeAlgorithm
            Case "NJ"
                ' Build the tree
                mTree.MakeTreeNJ(False)
            Case "UPGMA"
                ' Build the tree
                mTree.MakeTreeUPGMA()
            Case Else
                ' something went wrong
                Exit Sub
        End Select

        Dim strBuilder As New System.Text.StringBuilder

        ' Make a string for output
        strBuilder.Append("BOOTSTRAP SUPPORT FOR INTERIOR BRANCES IN THE TREE" + vbCrLf)
        strBuilder.Append("Tree building algorithm: " + TreeAlgorithm + vbCrLf)
        strBuilder.Append("Genetic distance: " + PopulationGenetics.DistanceIDToString(SelectedDistanceID) + vbCrLf)
        strBuilder.AppendLine()
        strBuilder.AppendLine()
        ' The support text comes from mGenepop, given the count, the distance ID and the algorithm
        ' name.
        strBuilder.Append(mGenepop.BootstrapSupportToString(NBootstraps, SelectedDistanceID, TreeAlgorithm))


        'Display the output
        rtbOutput.Text = strBuilder.ToString()
        tabsTreeFit.SelectedTab = tabOutput

    End Sub

    ''' <summary>
    ''' Writes NEXUS text for ten bootstrap trees to the desktop log after first building mTree from
    ''' the user's choices. The bootstrap trees always use Ds and NJ, whatever distance and
    ''' algorithm were chosen.
    ''' </summary>
    Private Sub MakeTreeviewFileOfBootstrappedTreesToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim GDist As Double(,)
        Dim TreeAlgorithm As String

        Me.Update()
        If mGenepop Is Nothing Then
            MessageBox.Show("You need to open some data first.", _
                            "TreeFit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Get a genetic distance and build the tree
        Dim SelectedDistanceID As PopulationGenetics.GeneticDistanceID
        SelectedDistanceID = PopulationGenetics.DistanceIDSelectedByUser()

        Me.Update()
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID.NoneSelected Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future3 Then
            Exit Sub
        End If
        If SelectedDistanceID = PopulationGenetics.GeneticDistanceID._Future4 Then
            Exit Sub
        End If
        GDist = mGenepop.GeneticDistance(SelectedDistanceID)

        ' Get the tree building algorithm from the user
        ' and build the tree
        Dim frmTreeAlgorithm As New frmChooseTreeBuildingAlgorithm
        frmTreeAlgorithm.ShowDialog()
        TreeAlgorithm = frmTreeAlgorithm.TreeAlgorithm

        mTree = New UnrootedTree
        mTree.UseDataFromArrays(mGenepop.PopIDs, GDist)

        ' build a tree from the distance matrix using the user's chosen algorithm
        Select Case TreeAlgorithm
            Case "NJ"
                mTree.MakeTreeNJ(False)
            Case "UPGMA"
                mTree.MakeTreeUPGMA()
            Case Else
                ' something went wrong
                Exit Sub
        End Select


        ' make the bootstrapped trees
        Dim strBuilder As New System.Text.StringBuilder
        Dim pop1, BootstrapInd As Integer

        Dim genotypeBootstrap As CGenotypesInSamples
        Dim Tree As UnrootedTree
        Dim DsBootstrapped As Double(,)

        strBuilder.Append("#NEXUS" + vbCrLf)
        strBuilder.AppendLine()
        strBuilder.AppendLine()
        strBuilder.Append("BEGIN TREES;" + vbCrLf)
        strBuilder.Append("[!]" + vbCrLf)
        strBuilder.Append(vbTab + "TRANSLATE" + vbCrLf)
        ' The TRANSLATE block maps each index to its population ID, with a comma after every entry
        ' but the last. For populations A, B and C the lines are 0 A, then 1 B, then 2 C.
        For pop1 = 0 To mGenepop.NPops - 1
            strBuilder.Append(vbTab + pop1.ToString() + vbTab + mGenepop.PopIDs(pop1))
            If pop1 < mGenepop.NPops - 1 Then
                strBuilder.Append(",")
            End If
            strBuilder.AppendLine()
        Next pop1

        strBuilder.Append(vbTab + ";" + vbCrLf)

        ' Ten replicates, each written as a UTREE line named Bootstrap1 to Bootstrap10 using the
        ' tree's NexusToString text.
        For BootstrapInd = 1 To 10

            genotypeBootstrap = New CGenotypesInSamples
            Tree = New UnrootedTree
            ' Each replicate fills a new genotype object from mGenepop and builds its tree with
            ' mGenepop's population IDs, so the labels match the TRANSLATE block.
            genotypeBootstrap.BootstrapOverLoci(mGenepop)
            DsBootstrapped = genotypeBootstrap.Ds()
            Tree.UseDataFromArrays(mGenepop.PopIDs, DsBootstrapped)
            Tree.MakeTreeNJ(False)

            strBuilder.Append("UTREE * Bootstrap" & BootstrapInd.ToString & " = " & Tree.NexusToString & ";" + vbCrLf)

        Next BootstrapInd

        strBuilder.Append("ENDBLOCK;")


        ' The log is cleared first, so it holds only this NEXUS text afterwards.
        FileProcedures.ClearDesktopLog()
        FileProcedures.WriteToDesktopLog(strBuilder.ToString())


    End Sub

End Class

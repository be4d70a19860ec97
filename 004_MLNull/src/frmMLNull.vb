''' <summary>
''' Main form of a Windows Forms program that loads a GENEPOP genotype file into one shared data
''' object and runs analyses on it from menu commands. Each analysis writes its text result into one
''' of three rich text boxes and switches to that tab. Opening a file replaces the data and clears
''' earlier results, and closing sets it to Nothing. Every analysis command first checks that data
''' is loaded. Null-allele estimation runs only after at least one locus has been flagged in the
''' loci dialog, and changing those flags clears the nulls tab.
''' </summary>
Public Class frmMLNull

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' The data set shared by all handlers; Nothing when no file is open, after Close, or after a
    ''' failed read.
    ''' </summary>
    Public mData As prisanix.GenotypesInSamples_WithNulls

    ''' <summary>
    ''' STAThread is needed because Windows Forms and the clipboard require a single-threaded
    ''' apartment; Run shows the default instance of this form.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        System.Windows.Forms.Application.Run(My.Forms.frmMLNull)
    End Sub

    Private Sub menuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuCopy.Click
        Try
            Dim rtb As RichTextBox
            ' If focus is on a control that is not a RichTextBox, or on none, the cast or the
            ' SelectedText access throws, and the empty Catch makes Copy do nothing.
            rtb = Me.ActiveControl
            Clipboard.SetDataObject(rtb.SelectedText)
        Catch
        End Try
    End Sub

    Private Sub FormLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Seeds the Visual Basic Rnd generator from the system timer once at startup, so Rnd
        ' sequences differ between runs.
        Randomize()
    End Sub

    Private Sub MenuOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles menuOpen.Click
        ' An empty name counts as no file chosen and leaves the current data and results
        ' untouched.
        Dim FName As String = prisanix.FileProcedures.Files_GetFileNameToOpen("Text File | *.*", "'GENEPOP' File to Open")
        If FName = "" Then Exit Sub
        ' Repaints the form after the dialog closes, before the read runs on the UI thread.
        Me.Refresh()
        Me.Update()

        ' A new object per file, so nothing carries over from the previous data set.
        mData = New prisanix.GenotypesInSamples_WithNulls
        ' Results from the earlier file no longer match, whether or not this one reads.
        rtbGeneral.Text = ""
        rtbNulls.Text = ""
        If mData.ReadGENEPOPFile(FName) Then
            rtbGenotypes.Text = mData.GenotypesToString
            tabsData.SelectedTab = tabGenotypes
        Else
            ' A failed read leaves mData as Nothing, so every command refuses to run instead of
            ' working on partly loaded data, and no genotypes are shown.
            mData = Nothing
            rtbGenotypes.Text = ""
        End If
    End Sub

    Private Sub menuSpecifyLociWithNulls_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSpecifyLociWithNulls.Click
        If mData Is Nothing Then
            MessageBox.Show("You need to open some data first.", "", System.Windows.Forms.MessageBoxButtons.OK)
            Exit Sub
        End If

        ' Starts False and becomes True only if some locus flag differs.
        Dim WereNullDesignationsChanged As Boolean
        Dim frmWhichLoci As New frmWhichLociHaveNull
        ' The dialog receives the same object, not a copy of the reference.
        frmWhichLoci.Data = mData
        frmWhichLoci.ShowDialog()
        ' Cancel or closing the window keeps the earlier designations.
        If Not frmWhichLoci.blnOK Then
            frmWhichLoci.Dispose()
            Exit Sub
        End If

        Dim L As Int32
        ' Stops at the first difference; only a real change clears the nulls tab, since its
        ' results were computed under the old flags.
        For L = 0 To mData.NLoci - 1
            If Not mData.NullPresent(L) = frmWhichLoci.NullPresent(L) Then
                WereNullDesignationsChanged = True
                Exit For
            End If
        Next
        ' The dialog's array is taken even when nothing changed.
        mData.NullPresent = frmWhichLoci.NullPresent
        frmWhichLoci.Dispose()

        If WereNullDesignationsChanged = True Then
            rtbNulls.Text = ""
        End If
    End Sub

    Private Sub menuHWTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuHWTest.Click
        If mData Is Nothing Then
            MessageBox.Show("You need to open some data first.", "", System.Windows.Forms.MessageBoxButtons.OK)
            Exit Sub
        End If

        Dim Iterations As Int32
        Try
            ' The string reply is converted to Int32; an empty reply (also what Cancel gives) or
            ' text such as "abc" throws and shows the message, while "1000" gives 1000.
            Iterations = InputBox("How many randomizations do you want to perform?", "", "", -1, -1)
        Catch
            MessageBox.Show("Unable to determine how many randomizations you want.", "", MessageBoxButtons.OK)
            Exit Sub
        End Try

        Me.Refresh()
        Me.Update()
        ' Replaces any earlier nulls result, including null-frequency estimates.
        rtbNulls.Text = mData.HWTestResultsToString(Iterations)
        tabsData.SelectedTab = tabNulls
    End Sub

    Private Sub menuSampleSizes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSampleSizes.Click
        If mData Is Nothing Then
            MessageBox.Show("You need to open some data first.", "", System.Windows.Forms.MessageBoxButtons.OK)
            Exit Sub
        End If

        rtbGeneral.Text = mData.SampleSizesToString
        tabsData.SelectedTab = tabGeneral
    End Sub

    Private Sub menuObservedAlleleFreqs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuObservedAlleleFreqs.Click
        If mData Is Nothing Then
            MessageBox.Show("You need to open some data first.", "", System.Windows.Forms.MessageBoxButtons.OK)
            Exit Sub
        End If

        Dim s As String
        s = "Allele frequencies OBSERVED" & vbNewLine & vbNewLine

        ' "0.00" formats each frequency to two decimals, for example 0.125 prints as 0.13 or 0.12
        ' depending on rounding.
        s = s & mData.AlleleFrequenciesToString("0.00")
        rtbGeneral.Text = s
        tabsData.SelectedTab = tabGeneral
    End Sub

    Private Sub MenuEstimateNullFrequency_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuEstimateNullFrequency.Click
        If mData Is Nothing Then
            MessageBox.Show("You need to open some data first.", "", System.Windows.Forms.MessageBoxButtons.OK)
            Exit Sub
        End If

        Dim NullPresent As Boolean = False
        Dim L As Int32
        ' At least one flagged locus is required before the estimation is allowed to run.
        For L = 0 To mData.NLoci - 1
            If mData.NullPresent(L) = True Then
                NullPresent = True
                Exit For
            End If
        Next
        If NullPresent = False Then
            MessageBox.Show("None of the loci have been designated as having a null. You need to specify which loci have a null before performing this analysis. See the function 'Specify which loci have nulls' located in the 'Nulls' menu.", "ML-Relate", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The EM estimate runs first so the following call can format its results.
        mData.EstimateNullAlleleFrequencies_EM()

        rtbNulls.Text = mData.AlleleFrequenciesToStringWithNulls
        tabsData.SelectedTab = tabNulls
    End Sub

    Private Sub menuAlleleList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuAlleleList.Click
        If mData Is Nothing Then
            MessageBox.Show("You need to open some data first.", "", System.Windows.Forms.MessageBoxButtons.OK)
            Exit Sub
        End If

        rtbGeneral.Text = mData.AlleleListToString
        tabsData.SelectedTab = tabGeneral
    End Sub

    Private Sub menuHexp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If mData Is Nothing Then
            MessageBox.Show("You need to open some data first.", "", System.Windows.Forms.MessageBoxButtons.OK)
            Exit Sub
        End If

        Dim s As String
        ' Header text is prepended to the formatted values.
        s = "Expected Heterozygosity (aka gene diversity)" & vbNewLine
        s = s & "(unbiased estimator of Nei 1978)" & vbNewLine
        s = s & vbNewLine
        s = s & mData.HexpToString
        rtbGeneral.Text = s
        tabsData.SelectedTab = tabGeneral
    End Sub

    Private Sub menuClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuClose.Click
        ' Releases the data and clears all three tabs, so later commands show the open-data
        ' prompt.
        mData = Nothing
        rtbGeneral.Text = ""

        rtbGenotypes.Text = ""
        rtbNulls.Text = ""
    End Sub
End Class

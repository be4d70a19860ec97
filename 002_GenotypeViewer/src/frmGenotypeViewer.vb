' Loads a GENEPOP file into a CGenotypesInSamples object and fills a set of rich text tabs with
' its text summaries. The loaded object is kept in mGenepop, which the close, tree and header
' routines then use. It is replaced only when a read succeeds.
Imports prisanix
Public Class frmGenotypeViewer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Stays Nothing until a read succeeds; GenotypeViewerHeader reads its ID without checking, so
    ''' a file must be opened first.
    ''' </summary>
    Private mGenepop As CGenotypesInSamples

    Private Sub frmGenotypeViewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub menuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuCopy.Click
        Try
            ' CType throws when the focused control is not a RichTextBox, and the empty Catch
            ' turns that into doing nothing.
            Dim rtb As RichTextBox = CType(Me.ActiveControl, RichTextBox)
            Clipboard.SetDataObject(rtb.SelectedText)
        Catch
        End Try
    End Sub

    Private Sub MenuOpenGENEPOP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuOpenGENEPOP.Click
        Dim fileName As String
        ' A fresh object is read into so that mGenepop is replaced only after ReadGENEPOPFile
        ' returns True.
        Dim genepop As New CGenotypesInSamples
        Me.Refresh()
        fileName = FileProcedures.Files_GetFileNameToOpen("GENEPOP | *.*", "Select GENEPOP File to open.")
        ' An empty name is treated as no selection, and every tab keeps its previous text and data.
        If fileName = "" Then Exit Sub
        Me.Refresh()
        ' A file that cannot be read leaves every tab, and the data they show, as it was.
        If Not genepop.ReadGENEPOPFile(fileName) Then Exit Sub
        mGenepop = genepop
        rtbInput.Text = mGenepop.GenotypesToString
        tabsGenotypeViewer.SelectedTab = tabInput
        rtbSampleSizes.Text = mGenepop.SampleSizesToString
        rtbMissingData.Text = mGenepop.MissingDataCountsToString
        rtbAlleles.Text = mGenepop.AlleleListToString
        rtbHeterozygosity.Text = mGenepop.HexpToString
        rtbAlleleCounts.Text = mGenepop.AlleleCountsToString
        rtbAlleleFreqs.Text = mGenepop.AlleleFrequenciesToString
        ' Pairwise Fst needs at least two populations; with one, the tab shows "N/a" instead.
        If mGenepop.NPops > 1 Then
            rtbFst.Text = mGenepop.ThetaWCPairwiseToString
        Else
            rtbFst.Text = "N/a"
        End If
    End Sub

    ''' <summary>
    ''' Only the input tab is cleared; the other tabs keep the text of the last file.
    ''' </summary>
    Private Sub menuCloseGENEPOPFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mGenepop = Nothing
        rtbInput.Text = ""
    End Sub

    Private Sub menuEstimateNJTree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Without this guard, MakeNJTreeViewFile would be called on Nothing.
        If mGenepop Is Nothing Then
            MessageBox.Show("You need to open a GENEPOP file first.", "Stream Tree", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        mGenepop.MakeNJTreeViewFile()
        MessageBox.Show("Done.", "Stream Trees", MessageBoxButtons.OK, MessageBoxIcon.None)
    End Sub

    Function GenotypeViewerHeader() As String
        Dim out As String

        ' out starts as Nothing, which VB concatenation treats as an empty string.
        out = out & "Date:  " & CStr(Now) & vbCrLf
        out = out & "Data:  " & mGenepop.ID & vbCrLf
        out = out & vbCrLf
        out = out & vbCrLf

        Return out
    End Function

    Private Sub MenuItem10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub
End Class

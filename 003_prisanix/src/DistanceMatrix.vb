' Loads a symmetric distance matrix stored as a lower triangle in a text file, keeping a title,
' one ID per population and the population count behind read-only properties. The reader asks for
' a path when none is given and drops blank lines. It then treats the first line as the title and
' each later line as an ID followed by distances to the earlier rows, mirroring every value across
' the diagonal.
Imports prisanix.FileProcedures
Imports prisanix.Strings
Public Class DistanceMatrix
    Private mTitle As String
    Private mD(,) As Double
    Private mIDs() As String
    Private mNPops As Integer
    Public ReadOnly Property Title() As String
        Get
            Return mTitle
        End Get
    End Property
    ''' <summary>
    ''' Returns the array reference itself, so changes made by callers alter this object's matrix.
    ''' </summary>
    Public ReadOnly Property D() As Double(,)
        Get
            Return mD
        End Get
    End Property
    Public ReadOnly Property IDs() As String()
        Get
            Return mIDs
        End Get
    End Property
    Public ReadOnly Property NPops() As Integer
        Get
            Return mNPops
        End Get
    End Property
    Public Sub WriteDistancesToMEGADistanceFile(ByVal strPath As String)
        Dim intRow, intColumn As Integer
        If strPath = "" Then
            strPath = Files_GetFileNameToSaveAs("MEGA file | *.meg", "Name of File to Create")
        End If

    End Sub

    Public Function ReadMatrixFromTextFile(Optional ByVal strPath As String = "") As Boolean
        Dim strFile(0) As String
        Dim intRow, intColumn As Integer
        Dim strString, strHolder As String
        If strPath = "" Then
            strPath = Files_GetFileNameToOpen("Text File |*.txt", "Name of file containing distance matrxix?")
        End If
        If strPath = "" Then Return False
        If Not Files_ReadArrayFromFilePath(strPath, strFile) Then Return False
        Files_RemoveBlankLinesFromArray(strFile)
        mTitle = strFile(0)
        ' Every remaining line is one population, so a title plus three rows gives three IDs and a
        ' 3x3 matrix; a title alone gives zero and returns True without reading rows.
        mNPops = strFile.Length - 1
        ReDim mIDs(mNPops - 1)
        ReDim mD(mNPops - 1, mNPops - 1)
        Try
            For intRow = 0 To mNPops - 1 Step 1
                strString = strFile(intRow + 1)
                Strings_GetNextString(strString, mIDs(intRow), " ", vbTab, "", "", "", "")
                'take care of self diff = 0
                strHolder = ""
                ' Row i supplies exactly i values for columns 0 to i-1, so intRow = 2 fills [2,0]
                ' and [2,1] and their mirrors, while the diagonal keeps the zero from ReDim.
                For intColumn = 0 To intRow - 1 Step 1
                    Strings_GetNextString(strString, strHolder, " ", vbTab, "", "", "", "")
                    mD(intRow, intColumn) = CDbl(strHolder)
                    mD(intColumn, intRow) = mD(intRow, intColumn)
                Next intColumn
                ' Text left after the expected values fails the whole read instead of being
                ' ignored.
                If strString.Length > 0 Then
                    MessageBox.Show("There seems to be extra text in data for  " & IDs(intRow) & "." & vbCrLf & vbCrLf & "The extra text is: '" & strString & "'", "Read Matrix From File", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Return False
                End If
            Next intRow
            Return True
        Catch
            MessageBox.Show("There was an error reading the distance file." & vbCrLf & vbCrLf & "The error occured at line " & CStr(intRow + 2) & "." & vbCrLf & vbCrLf & "The text at that line is : '" & strFile(intRow + 1) & "'" & vbCrLf & vbCrLf & "Windows has described the problem as: " & Err.Description, "Read Distance Matrix", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            Return False
        End Try
    End Function
End Class

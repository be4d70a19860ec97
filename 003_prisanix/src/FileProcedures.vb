' Wraps common file chores for the rest of the program: open and save dialogs, reading a whole
' file or its lines into an array, parsing tab-separated tables into a two-dimensional array, and
' creating or appending to text files. Files_MakeTextFile empties a file and Files_WriteToFile
' appends to it, and the desktop log subs call these with fixed paths. The line readers open each
' file twice, first counting lines to size the array and then filling it.
Imports prisanix.ArrayProcedures
Imports prisanix.GeneralProcedures
Imports prisanix.MathProcedures


Public Module FileProcedures
    ''' <summary>
    ''' Returns True and hands back the whole content through strText; when the path is missing it
    ''' shows a message box, returns False and leaves strText unchanged.
    ''' </summary>
    Public Function Files_GetTextOfFile(ByVal strPath As String, _
            ByRef strText As String) As Boolean

        If System.IO.File.Exists(strPath) = True Then
            Dim obj As New System.IO.StreamReader(strPath)
            strText = obj.ReadToEnd()
            obj.Close()
            Return True
        Else
            MsgBox(strPath & " does not exist.")
            Return False
        End If


    End Function
    ''' <summary>
    ''' The clear and write subs work in pairs: clearing empties a fixed log file on the desktop,
    ''' and writing appends to that file without adding a line break.
    ''' </summary>
    Public Sub ClearDesktopLog()
        Files_MakeTextFile("C:\Documents and Settings\jdoe\Desktop\log.txt")
    End Sub
    Public Sub WriteToDesktopLog(ByVal strOut As String)
        Files_WriteToFile("C:\Documents and Settings\jdoe\Desktop\log.txt", strOut)

    End Sub
    Public Sub ClearDesktopLog2()
        Files_MakeTextFile("C:\Documents and Settings\jdoe\Desktop\log2.txt")
    End Sub
    Public Sub WriteToDesktopLog2(ByVal strOut As String)
        Files_WriteToFile("C:\Documents and Settings\jdoe\Desktop\log2.txt", strOut)

    End Sub
    'prompts the user to choose a filename
    'the strFilter should have the following structure
    'EXAMPLES
    'Summit file (.sum)|*.SUM
    'Text file|*.txt|All files|*.*

    'See Also
    'Files_GetFileNameToOpen
    Public Function Files_GetFileNameToSaveAs(ByVal strFilter As String, Optional ByVal strTitle As String = "") As String

        Dim obj As New System.Windows.Forms.SaveFileDialog

        With obj
            .Filter = strFilter
            .Title = strTitle
            .OverwritePrompt = True
            .ShowDialog()
        End With

        ' OverwritePrompt has already asked the user about an existing file, so the file is
        ' deleted here. On cancel FileName is empty, nothing is deleted and an empty string is
        ' returned.
        If System.IO.File.Exists(obj.FileName) = True Then
            System.IO.File.Delete(obj.FileName)
        End If

        Return obj.FileName

    End Function
    'deletes file if it exists.

    Public Sub Files_MakeTextFile(ByVal strPath As String)

        Dim fstream As System.IO.FileStream

        ' In Visual Basic a Nothing string compares equal to an empty one, so both cases end the
        ' sub without touching the disk.
        Select Case strPath
            Case Nothing
            Case ""
                Exit Sub
            Case Else
                If System.IO.File.Exists(strPath) Then
                    System.IO.File.Delete(strPath)
                End If

                ' The delete above is needed because CreateNew fails on an existing file; what
                ' remains is an empty file.
                fstream = System.IO.File.Open(strPath, System.IO.FileMode.CreateNew)
                fstream.Close()
                fstream.Dispose()
        End Select


    End Sub
    'opens the file, writes the string strOutput, and closes the file
    Public Function Files_WriteToFile(ByVal strPath As String, ByVal strOutput As String) As Boolean

        Select Case strPath
            Case ""
                Return False
            Case Nothing
                Return False
            Case Else
                Try
                    ' True opens in append mode. ASCII encoding writes any non-ASCII character as
                    ' a question mark, and every exception becomes a False result.
                    Using strm As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(strPath, True, System.Text.Encoding.ASCII)
                        strm.Write(strOutput)
                    End Using
                    Return True
                Catch
                    Return False
                End Try
        End Select

    End Function
    'found on http://support.microsoft.com/kb/317988
    'OpenFileDialog blocking temp files
    'Once you have declared an OpenFileDialog object,
    'you can set properties and call methods on the object.
    Public Sub Files_ReadArrayFromTextFileSelectedByUser(ByVal strFilter As String, _
     ByRef strFileName As String, ByRef FileArray() As String, _
        Optional ByRef blnFileOpened As Boolean = False)


        blnFileOpened = False
        Dim I, n As Integer
        Dim obj As New System.Windows.Forms.OpenFileDialog
        Dim objstream As System.IO.StreamReader

        With obj
            .Filter = strFilter
            .AddExtension = True
            .CheckFileExists = True
            .ShowDialog()
        End With

        ' FileName is empty when the user cancels, which leaves blnFileOpened False and FileArray
        ' as it was.
        strFileName = obj.FileName

        If strFileName = "" Then
            Exit Sub
        End If

        objstream = New System.IO.StreamReader(strFileName)

        ' The first pass counts lines so the array can be sized before the second pass fills it.
        ' An empty file gives n = 0 and an empty array.
        Do Until objstream.Peek = -1
            objstream.ReadLine()
            n = n + 1
        Loop

        objstream.Close()

        ReDim FileArray(0 To n - 1)

        objstream = New System.IO.StreamReader(strFileName)

        Do Until objstream.Peek = -1
            ' Trim strips tabs, spaces, line feeds and carriage returns from both ends of each
            ' line.
            FileArray(I) = objstream.ReadLine().Trim(Chr(Keys.Tab), " "c, Chr(Keys.LineFeed), Chr(Keys.Enter))
            I = I + 1
        Loop

        objstream.Close()
        objstream = Nothing

        ' blnFileOpened becomes True only when a file was chosen and it held at least one line.
        If strFileName <> "" Then
            If FileArray.Length > 0 Then
                blnFileOpened = True
            End If
        End If

    End Sub


    ''' <summary>
    ''' Uses the same two-pass read as the dialog version, but for a given path and trimming only
    ''' tabs and spaces; it returns True whenever no exception is thrown.
    ''' </summary>
    Public Function Files_ReadArrayFromFilePath(ByVal strPath As String, ByRef FileArray() As String) As Boolean

        Dim I, n As Integer

        Dim objstream As New System.IO.StreamReader(strPath)

        ' An empty file gives n = 0 and an empty array.
        Do Until objstream.Peek = -1
            objstream.ReadLine()
            n = n + 1
        Loop

        objstream.Close()

        ReDim FileArray(0 To n - 1)

        objstream = New System.IO.StreamReader(strPath)

        Do Until objstream.Peek = -1
            FileArray(I) = objstream.ReadLine().Trim(Chr(Keys.Tab), " "c)
            I = I + 1
        Loop

        objstream.Close()
        objstream = Nothing
        Return True

    End Function


    Public Function ReadTwoDimArrayFromTabDelimittedTextFile(ByVal strPath As String, _
    ByVal NRecordsPerLine As Integer) As String(,)
        Dim I, n As Integer
        Dim objstream As New System.IO.StreamReader(strPath)
        ' Unlike the other readers, this loop reads before testing Peek, so an empty file still
        ' counts as one row.
        Do
            objstream.ReadLine()
            n = n + 1
        Loop Until objstream.Peek = -1
        objstream.Close()
        Dim outArray(0 To n - 1, 0 To NRecordsPerLine - 1) As String
        Dim strLine() As String
        Dim parser As New FileIO.TextFieldParser(strPath, System.Text.Encoding.Default)
        parser.Delimiters = New String() {vbTab}
        parser.TrimWhiteSpace = True
        ' The parser skips lines that start with an asterisk, but the loop above counted them, so
        ' each one leaves an unfilled row of Nothing at the end of the result.
        parser.CommentTokens = New String() {"*"}
        Do While Not parser.EndOfData
            strLine = parser.ReadFields()
            ' Each parsed line must hold at least NRecordsPerLine fields; any extra fields are
            ' ignored.
            For J As Integer = 0 To NRecordsPerLine - 1
                outArray(I, J) = strLine(J)
            Next
            I = I + 1
        Loop
        parser.Close()
        Return outArray


    End Function


    Public Sub Files_RemoveBlankLinesFromArray(ByRef FileArray() As String)
        Dim I, j As Integer

        ' j counts kept entries and also serves as the write position, so {"a", "", "b"} becomes
        ' {"a", "b"} with j = 2. Nothing elements count as blank, and an all-blank array ends up
        ' empty.
        For I = 0 To FileArray.Length - 1
            If FileArray(I) <> "" Then
                j = j + 1
                FileArray(j - 1) = FileArray(I)
            End If
        Next
        ReDim Preserve FileArray(0 To j - 1)

    End Sub
    'prompts the user to choose a filename
    'Examples
    '"Summit file (*.sum)|*.SUM"
    Public Function Files_GetFileNameToOpen(ByVal strFilter As String, Optional ByVal strTitle As String = "") As String
        Dim obj As New System.Windows.Forms.OpenFileDialog
        With obj
            .Filter = strFilter
            .Title = strTitle
            .ShowDialog()
        End With
        ' Returns an empty string when the dialog is cancelled.
        Return obj.FileName


    End Function

End Module

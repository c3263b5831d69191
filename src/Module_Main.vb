' Reads a task list of executable names from a fixed-name text file in the working directory,
' validates it, then sets or clears bit &H20 of the byte at offset 150 in each listed file. The
' text is first read into a list of lines and parsed into an enable list and a disable list. Every
' enable entry is patched before any disable entry, so a name in both lists ends with the bit
' cleared. Every outcome reports through message boxes, and the closing "Finished" box is shown on
' every path.
Imports System.IO
Imports System.Windows.Forms

Module Module_Main
    Private Const PROGRAM_NAME As String = "CALTADEX LASE 1.0.0"

    <STAThread()> _
    Public Sub Main()
        ' The name is relative, so it resolves against the current working directory rather than
        ' the executable's folder.
        If File.Exists("CALTADEX LASE Tasklist.txt") Then
            Dim tasklist As New List(Of String)

            ' If reading fails partway, the error is shown and parsing still continues with
            ' whatever lines were read before the exception.
            Try
                Dim tasklist_StreamReader As New StreamReader("CALTADEX LASE Tasklist.txt")
                While Not tasklist_StreamReader.EndOfStream
                    tasklist.Add(tasklist_StreamReader.ReadLine())
                End While
                tasklist_StreamReader.Close()
            Catch ex As Exception
                MessageBox.Show("Reading tasklist file (""CALTADEX LASE Tasklist.txt"") failed." & vbNewLine & "Windows threw this exception:" & vbNewLine & ex.Message, PROGRAM_NAME & " - Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End Try

            Dim task_EnableListOfStrings As New List(Of String)
            Dim task_EnableAvailable As Boolean = False
            Dim task_DisableListOfStrings As New List(Of String)
            Dim task_DisableAvailable As Boolean = False
            ' Points at the list for the section header seen most recently and stays Nothing until
            ' the first header, which is what makes entries above any header invalid.
            Dim taskCurrent_ListOfStrings As List(Of String) = Nothing
            Dim task_AllValid As Boolean = True

            For Index As Integer = 0 To tasklist.Count - 1
                ' Validation stops at the first bad line; the flag is checked at the top, so the
                ' offending line itself is the last one examined.
                If (Not task_AllValid) Then Exit For
                Dim currentLine As String = tasklist(Index)
                Select Case currentLine
                    Case "[enable]"
                        taskCurrent_ListOfStrings = task_EnableListOfStrings
                        ' A second "[enable]" header makes the whole file invalid. For example,
                        ' "[enable]", "a.exe", "[enable]" fails on the third line.
                        task_AllValid = (Not task_EnableAvailable)
                        task_EnableAvailable = True
                    Case "[disable]"
                        taskCurrent_ListOfStrings = task_DisableListOfStrings
                        task_AllValid = (Not task_DisableAvailable)
                        task_DisableAvailable = True
                    ' Blank lines are ignored anywhere, including before the first header.
                    Case ""
                    Case Else
                        ' An entry needs at least one character before a case-sensitive ".exe"
                        ' suffix, so "a.exe" (length 5) is accepted while ".exe" or "A.EXE" make
                        ' the file invalid.
                        If (currentLine.Length >= 5) AndAlso (currentLine.EndsWith(".exe")) AndAlso (Not taskCurrent_ListOfStrings Is Nothing) Then
                            taskCurrent_ListOfStrings.Add(currentLine)
                        Else
                            task_AllValid = False
                        End If
                End Select
            Next

            If task_AllValid Then
                ' A file with only headers and blank lines is valid but has no tasks, and it gets
                ' a warning instead.
                If (task_EnableListOfStrings.Count > 0) OrElse (task_DisableListOfStrings.Count > 0) Then
                    Dim aborted As Boolean = False
                    Dim taskLine As Integer
                    For taskLine = 0 To task_EnableListOfStrings.Count - 1
                        If aborted Then Exit For
                        Dim fileName As String = task_EnableListOfStrings.Item(taskLine)
                        If File.Exists(fileName) Then
                            Dim retry As Boolean = True
                            While (retry)
                                Dim taskFile As FileStream = Nothing
                                Try
                                    ' FileShare.None makes the open fail while another process
                                    ' holds the file, which is the usual case the retry prompt
                                    ' below handles.
                                    taskFile = New FileStream(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                                    ' ReadByte advances the position to 151, so the position is
                                    ' reset to 150 before writing, which overwrites the same byte
                                    ' in place.
                                    taskFile.Position = 150
                                    Dim value As Integer = taskFile.ReadByte()
                                    ' OR sets only bit 5 and keeps the other bits. For example,
                                    ' &H0F becomes &H2F, and a byte that already has the bit is
                                    ' written back unchanged.
                                    value = value Or &H20
                                    taskFile.Position = 150
                                    taskFile.WriteByte(CByte(value))
                                    retry = False
                                Catch ex As Exception
                                    Dim result As DialogResult = MessageBox.Show("Modifying file (""" & fileName & """) failed." & vbNewLine & "Windows threw this exception:" & vbNewLine & ex.Message & vbNewLine & "Retry?", PROGRAM_NAME & " - Error", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                                    ' Yes retries this file, No skips to the next file, and Cancel
                                    ' sets the abort flag, which also skips every remaining enable
                                    ' and disable entry.
                                    aborted = (result = Windows.Forms.DialogResult.Cancel)
                                    retry = ((result = Windows.Forms.DialogResult.Yes) AndAlso (Not aborted))
                                End Try
                                If (Not taskFile Is Nothing) Then taskFile.Close()
                            End While
                        Else
                            ' A missing file does not stop the run unless the user chooses Cancel,
                            ' which aborts both loops.
                            aborted = MessageBox.Show("File (""" & fileName & """) does not exist.", PROGRAM_NAME & " - Warning", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Cancel
                        End If
                    Next
                    ' The abort flag carries over from the enable loop, so a Cancel there means
                    ' this loop exits on its first check.
                    For taskLine = 0 To task_DisableListOfStrings.Count - 1
                        If aborted Then Exit For
                        Dim fileName As String = task_DisableListOfStrings.Item(taskLine)
                        If File.Exists(fileName) Then
                            Dim retry As Boolean = True
                            While (retry)
                                Dim taskFile As FileStream = Nothing
                                Try
                                    taskFile = New FileStream(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                                    taskFile.Position = 150
                                    Dim value As Integer = taskFile.ReadByte()
                                    ' AND with &HDF clears only bit 5. For example, &H2F becomes
                                    ' &H0F.
                                    value = value And &HDF
                                    taskFile.Position = 150
                                    taskFile.WriteByte(CByte(value))
                                    retry = False
                                Catch ex As Exception
                                    Dim result As DialogResult = MessageBox.Show("Modifying file (""" & fileName & """) failed." & vbNewLine & "Windows threw this exception:" & vbNewLine & ex.Message & vbNewLine & "Retry?", PROGRAM_NAME & " - Error", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                                    aborted = (result = Windows.Forms.DialogResult.Cancel)
                                    ' Cancel is not Yes, so it ends the retry loop here just as it
                                    ' does in the enable loop.
                                    retry = (result = Windows.Forms.DialogResult.Yes)
                                End Try
                                If (Not taskFile Is Nothing) Then taskFile.Close()
                            End While
                        Else
                            aborted = MessageBox.Show("File (""" & fileName & """) does not exist.", PROGRAM_NAME & " - Warning", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Cancel
                        End If
                    Next
                Else
                    MessageBox.Show("Tasklist file (""CALTADEX LASE Tasklist.txt"") does not contain any tasks. Please add tasks as described in the manual.", PROGRAM_NAME & " - Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                End If
            Else
                MessageBox.Show("Tasklist file (""CALTADEX LASE Tasklist.txt"") is invalid. Please create one as described in the manual.", PROGRAM_NAME & " - Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            End If
        Else
            MessageBox.Show("Tasklist file (""CALTADEX LASE Tasklist.txt"") not found. Please create one as described in the manual.", PROGRAM_NAME & " - Warning", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End If
        ' This box appears after every branch, including errors, missing files and aborts.
        MessageBox.Show("Finished." & vbNewLine & "http://www.software-vendor.example", PROGRAM_NAME & " - Information", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
    End Sub
End Module

Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Runs the program's own entry point in a temporary working directory and answers its message
' boxes from a System.Windows.Forms.Timer, which ticks inside each box's modal loop.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainTests
    Implements IDisposable

    Private Const Warning As String = "CALTADEX LASE 1.0.0 - Warning"
    Private Const [Error] As String = "CALTADEX LASE 1.0.0 - Error"
    Private Const Finished As String = "CALTADEX LASE 1.0.0 - Information"

    ''' <summary>
    ''' Each test instance gets its own fresh folder under the temp path, so files written by one
    ''' test are never seen by another.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly previousFolder As String = Environment.CurrentDirectory
    ' Called with the button's text just before a button is pressed.
    Private beforePress As Action(Of String)

    Public Sub New()
        Directory.CreateDirectory(folder)
        ' The program reads and writes its files by bare relative names, so switching the working
        ' directory points both the tests and Sub Main at this folder.
        Environment.CurrentDirectory = folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The working directory is restored first so that the folder being deleted is no longer
        ' the current directory.
        Environment.CurrentDirectory = previousFolder
        Directory.Delete(folder, True)
    End Sub

    ' Writes a file of the given length whose byte 150 (if it has one) is value150.
    Private Shared Function WriteExe(name As String, value150 As Byte, Optional length As Integer = 200) As Byte()
        ' The filler is (i * 7 + 3) Mod 256, so every byte is predictable. At i = 150 it gives
        ' 1053 Mod 256 = 29, which is then overwritten.
        Dim data(length - 1) As Byte
        For i As Integer = 0 To length - 1
            data(i) = CByte((i * 7 + 3) Mod 256)
        Next
        ' When length is 150, the valid indexes are 0 to 149, so the file has no byte 150 and
        ' value150 is ignored.
        If length > 150 Then data(150) = value150
        File.WriteAllBytes(name, data)
        Return data
    End Function

    ' Runs Sub Main with the tasklist (none if Nothing), pressing the given buttons in order and
    ' OK on every box after them. Returns the captions of the boxes shown, in order.
    Private Function RunMain(tasklist As String, ParamArray answers As String()) As List(Of String)
        If tasklist IsNot Nothing Then File.WriteAllText("CALTADEX LASE Tasklist.txt", tasklist)
        Dim captions As New List(Of String)
        Dim pending As New Queue(Of String)(answers)
        ' Boxes of earlier runs may still be listed as open.
        Dim handled As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form)())
        ' A Windows Forms timer ticks on the UI thread through message dispatch, and a message
        ' box's modal loop pumps those messages, so the tick handler runs while Main is blocked
        ' inside the box.
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If handled.Contains(box) Then Continue For
                    handled.Add(box)
                    captions.Add(box.Text)
                    ' Each newly seen box takes the next queued answer in order. Once the queue is
                    ' empty, every further box gets "OK".
                    Dim answer As String = If(pending.Count > 0, pending.Dequeue(), "OK")
                    Dim buttons As List(Of Button) = box.Controls.OfType(Of Button)().ToList()
                    Dim pressed As Button = buttons.FirstOrDefault(Function(b) b.Text = answer)
                    ' A missing button is recorded as a fake caption so the caption assertion
                    ' fails. The last button is then pressed anyway so the box closes and the run
                    ' cannot hang.
                    If pressed Is Nothing Then
                        captions.Add("no button " & answer)
                        pressed = buttons.Last()
                    End If
                    If beforePress IsNot Nothing Then beforePress(answer)
                    pressed.PerformClick()
                Next
            End Sub
        timer.Start()
        Try
            ' The entry point of the assembly named TLLASE is invoked with no arguments, and this
            ' call returns only after Main has finished and every box has been answered.
            Reflection.Assembly.Load("TLLASE").EntryPoint.Invoke(Nothing, Nothing)
        Finally
            ' Disposing in Finally stops the ticks even when Main throws, so a later run never
            ' gets stray clicks.
            timer.Dispose()
        End Try
        Return captions
    End Function

    <Fact>
    Public Sub EnableSetsBit20OfByte150InEachListedFile()
        Dim a As Byte() = WriteExe("a.exe", &HC)
        Dim b As Byte() = WriteExe("b.exe", &HC)

        ' A leading blank line and a blank line between names are accepted. 0x0C OR 0x20 gives
        ' 0x2C.
        Assert.Equal({Finished}, RunMain(vbCrLf & "[enable]" & vbCrLf & "a.exe" & vbCrLf & vbCrLf & "b.exe" & vbCrLf))

        a(150) = &H2C
        b(150) = &H2C
        Assert.Equal(a, File.ReadAllBytes("a.exe"))
        Assert.Equal(b, File.ReadAllBytes("b.exe"))
    End Sub

    <Fact>
    Public Sub DisableClearsBit20AndRunsAfterEnable()
        Dim a As Byte() = WriteExe("a.exe", &H2F)
        Dim both As Byte() = WriteExe("both.exe", &HF)

        ' both.exe ends at its starting 0x0F even though it appears under [enable] after
        ' [disable], so enabling must happen first and disabling last: 0x0F becomes 0x2F and then
        ' 0x0F again.
        Assert.Equal({Finished}, RunMain("[disable]" & vbLf & "a.exe" & vbLf & "both.exe" & vbLf & "[enable]" & vbLf & "both.exe"))

        a(150) = &HF
        Assert.Equal(a, File.ReadAllBytes("a.exe"))
        Assert.Equal(both, File.ReadAllBytes("both.exe"))
    End Sub

    <Fact>
    Public Sub MissingTasklistWarns()
        Assert.Equal({Warning, Finished}, RunMain(Nothing))
    End Sub

    <Fact>
    Public Sub TasklistWithHeadersOnlyWarnsOfNoTasks()
        Assert.Equal({Warning, Finished}, RunMain("[enable]" & vbLf & vbLf & "[disable]" & vbLf))
    End Sub

    <Theory>
    <InlineData("[enable]|a.exe|[enable]|b.exe")>
    <InlineData("a.exe|[enable]|b.exe")>
    <InlineData("[enable]|a.exe|b.EXE")>
    <InlineData("[disable]|a.exe|.exe")>
    Public Sub InvalidTasklistChangesNoFile(tasklist As String)
        ' Each invalid tasklist must be rejected before any write, so even a.exe, which is listed
        ' validly in some cases, must keep its bytes.
        Dim a As Byte() = WriteExe("a.exe", &HC)
        Dim b As Byte() = WriteExe("b.exe", &H2C)

        Assert.Equal({[Error], Finished}, RunMain(tasklist.Replace("|", vbLf)))

        Assert.Equal(a, File.ReadAllBytes("a.exe"))
        Assert.Equal(b, File.ReadAllBytes("b.exe"))
    End Sub

    <Theory>
    <InlineData("OK", &H2C, &HF)>
    <InlineData("Cancel", &HC, &H2F)>
    Public Sub MissingFileAsksToGoOnOrStop(answer As String, aAfter As Byte, bAfter As Byte)
        WriteExe("a.exe", &HC)
        WriteExe("b.exe", &H2F)

        ' With OK, the run goes past missing.exe: a becomes 0x2C and b becomes 0x0F. With Cancel,
        ' neither later file is touched.
        Assert.Equal({Warning, Finished}, RunMain("[enable]" & vbLf & "missing.exe" & vbLf & "a.exe" & vbLf & "[disable]" & vbLf & "b.exe", answer))

        Assert.Equal(aAfter, File.ReadAllBytes("a.exe")(150))
        Assert.Equal(bAfter, File.ReadAllBytes("b.exe")(150))
    End Sub

    <Fact>
    Public Sub ShortFileUnderEnableNoLeavesItAndGoesOn()
        Dim shortFile As Byte() = WriteExe("short.exe", 0, 150)
        WriteExe("b.exe", &HC)

        ' Answering No skips short.exe unchanged, and b.exe is still enabled afterwards.
        Assert.Equal({[Error], Finished}, RunMain("[enable]" & vbLf & "short.exe" & vbLf & "b.exe", "No"))

        Assert.Equal(shortFile, File.ReadAllBytes("short.exe"))
        Assert.Equal(&H2C, File.ReadAllBytes("b.exe")(150))
    End Sub

    <Fact>
    Public Sub ShortFileUnderEnableYesRetriesTheSameFile()
        WriteExe("short.exe", 0, 150)
        ' The program holds the file while it asks, so another process makes it 200 bytes long.
        beforePress = Sub(answer) If answer = "Yes" Then Process.Start("truncate", "-s 200 short.exe").WaitForExit()

        Assert.Equal({[Error], Finished}, RunMain("[enable]" & vbLf & "short.exe", "Yes"))

        Assert.Equal(&H20, File.ReadAllBytes("short.exe")(150))
    End Sub

    <Fact>
    Public Sub ShortFileUnderEnableCancelStopsEverythingLeft()
        WriteExe("short.exe", 0, 150)
        WriteExe("b.exe", &HC)
        WriteExe("c.exe", &H2F)

        Assert.Equal({[Error], Finished}, RunMain("[enable]" & vbLf & "short.exe" & vbLf & "b.exe" & vbLf & "[disable]" & vbLf & "c.exe", "Cancel"))

        ' Cancel leaves short.exe at 150 bytes and stops both b.exe under [enable] and c.exe under
        ' [disable].
        Assert.Equal(150, New FileInfo("short.exe").Length)
        Assert.Equal(&HC, File.ReadAllBytes("b.exe")(150))
        Assert.Equal(&H2F, File.ReadAllBytes("c.exe")(150))
    End Sub
End Class

''' <summary>
''' Tests toolVb's message box, clipboard and 7-Zip extraction through one shared instance. The
''' message box tests go through ShownBox, which starts a 100 ms forms timer before the blocking
''' show call. The timer's tick reads the first open form's title and its private msgbox_text field,
''' then closes the form so that show returns. Each extraction test works in a new temp folder named
''' with a Guid, and the success case first packs an archive with the 7zz command, so that command
''' must be on the path.
''' </summary>
Public Class toolVbTests
    Private ReadOnly tool As New night.toolVb()

    ' Shows a message box through show, closes it from a timer on this thread, and returns the
    ' title and text that it had.
    Private Function ShownBox(show As Action) As String()
        Dim seen As String() = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms
                    ' If the form has no such field, text is Nothing and GetValue throws inside
                    ' the tick.
                    Dim text = box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                    seen = {box.Text, text.GetValue(box)}
                    timer.Stop()
                    box.Close()
                    Exit For
                Next
            End Sub
        timer.Start()
        ' While show blocks, its message loop runs the timer's ticks, so seen is filled before it
        ' returns; if no form ever opens, seen stays Nothing.
        show()
        timer.Dispose()
        Return seen
    End Function

    <Fact>
    Public Sub MsgBoxShowsTextAndTitleUntilClosed()
        Assert.Equal({"night", "Saved."}, ShownBox(Sub() tool.MsgBox("Saved.", "night")))
        Assert.Equal({"", "No title."}, ShownBox(Sub() tool.MsgBox("No title.")))
    End Sub

    <Fact>
    Public Sub ClipboardReadsBackTheTextSet()
        Dim text = "night " & Guid.NewGuid().ToString()
        tool.Clipboard = text
        Assert.Equal(text, tool.Clipboard)
    End Sub

    <Fact>
    Public Sub Z7MeltExtractsEveryFileIntoTheFolder()
        ' The space in the paths must not split them on 7-Zip's command line.
        Dim work = Path.Combine(Path.GetTempPath(), "night " & Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(work, "in", "sub"))
        File.WriteAllText(Path.Combine(work, "in", "a.txt"), "first")
        File.WriteAllText(Path.Combine(work, "in", "sub", "b.txt"), "second")
        Dim zip = Path.Combine(work, "t.7z")
        ' Running 7zz from the in folder stores entries as a.txt and sub/b.txt, which the asserts
        ' expect to find again under out dir.
        Dim pack = New ProcessStartInfo("7zz", "a """ & zip & """ a.txt sub") With {
            .WorkingDirectory = Path.Combine(work, "in"), .UseShellExecute = False, .RedirectStandardOutput = True}
        ' Waiting for exit makes sure the archive is fully written before Z7Melt reads it.
        Process.Start(pack).WaitForExit()

        Dim output = tool.Z7Melt(zip, Path.Combine(work, "out dir"))

        Assert.Contains("Extracting archive: " & zip, output)
        Assert.Equal("first", File.ReadAllText(Path.Combine(work, "out dir", "a.txt")))
        Assert.Equal("second", File.ReadAllText(Path.Combine(work, "out dir", "sub", "b.txt")))
    End Sub

    <Fact>
    Public Sub Z7MeltOfAMissingArchiveReturnsTheErrorAndExtractsNothing()
        Dim work = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

        Dim output = tool.Z7Melt(Path.Combine(work, "none.7z"), Path.Combine(work, "out"))

        Assert.Contains("ERROR", output)
        ' The work folder was never created, so its absence shows that the failed extraction made
        ' no output folder.
        Assert.False(Directory.Exists(work))
    End Sub
End Class

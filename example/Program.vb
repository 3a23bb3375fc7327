' Calls each job of night's toolVb once: example.exe ARCHIVE FOLDER
Module Program
    <STAThread>
    Sub Main(args As String())
        Dim tool As New night.toolVb()
        tool.MsgBox("A message box with no title.")
        tool.MsgBox("A message box with a title.", "night")
        tool.Clipboard = "Text put on the clipboard by night"
        Console.WriteLine(tool.Clipboard)
        Console.WriteLine(tool.Z7Melt(args(0), args(1)))
    End Sub
End Module

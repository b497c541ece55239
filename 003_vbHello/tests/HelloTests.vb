''' <summary>
''' Each test starts the Far host stand-in with the plugin, as the start command does, in a new working
''' directory holding a.txt ("abc"), b.txt (empty) and a folder, and types its lines into it.
''' </summary>
Public Class HelloTests
    ''' <summary>
    ''' Same digest text that md5File gives for a file holding "abc", so it is what the plugin must
    ''' write and show for a.txt.
    ''' </summary>
    Private Const AbcMd5 As String = "900150983cd24fb0d6963f7d28e17f72"
    Private Const EmptyMd5 As String = "d41d8cd98f00b204e9800998ecf8427e"
    ''' <summary>
    ''' Shared by every Typed call in one test, so output accumulates and each returned text
    ''' includes all earlier runs.
    ''' </summary>
    Private ReadOnly output As New StringWriter()
    ''' <summary>
    ''' Replaced on each Typed call, so Editor, Clipboard and Command afterwards refer to the last
    ''' run's host.
    ''' </summary>
    Private host As Far.NET.Host

    Public Sub New()
        ' xUnit builds a new instance per test, so each test gets its own temp directory as the
        ' process's current directory and relative names below resolve there.
        Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName)
        File.WriteAllText("a.txt", "abc")
        File.WriteAllText("b.txt", "")
        Directory.CreateDirectory("folder")
    End Sub

    ''' <summary>
    ''' Lines are joined with LF so the host reads them one at a time as typed input.
    ''' </summary>
    Private Function Typed(ParamArray lines() As String) As String
        host = New Far.NET.Host(New StringReader(String.Join(vbLf, lines)), output)
        host.Run(GetType(Hello).Assembly.Location)
        Return output.ToString()
    End Function

    <Fact>
    Public Sub AttachRegistersTheItemShownFromAnotherAreaAndDetachUnregistersIt()
        Assert.Contains("[.NET (3)] Hello from VB.NET, " & Environment.UserName & "!!", Typed("area 3", "0"))
        ' Runs on the same host after the input ends, so the message checked is the last one in
        ' the output.
        host.Command("area 3")
        Assert.EndsWith("The plugins menu is empty" & vbLf, output.ToString())
    End Sub

    <Fact>
    Public Sub PanelsMenuSaysHelloAndTakesTheMd5OfTheSelectionOrElseOfTheFileUnderTheCursor()
        ' The selection holds a.txt and a folder, then the cursor is moved to b.txt once the
        ' selection is cleared.
        Dim shown As String = Typed("panels", "0", "0", "panels", "0", "1", "select a.txt folder", "panels", "0", "1",
                                    "select", "cursor b.txt", "panels", "0", "cancel", "panels", "0", "1")
        Assert.Contains("[.NET (777)] Hello from VB.NET", shown)
        Assert.Equal(AbcMd5, File.ReadAllText("a.txt.md5dig"))
        Assert.Equal(EmptyMd5, File.ReadAllText("b.txt.md5dig"))
        ' Exactly two digest files and two "created" messages show that the folder got none and no
        ' later run added a third.
        Assert.Equal(2, Directory.GetFiles(".", "*.md5dig").Length)
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(shown, "created").Count)
    End Sub

    <Fact>
    Public Sub EditorMenuSaysHelloInsertsAGuidAndShowsThePlaceholder()
        Dim shown As String = Typed("editor", "0", "0", "editor", "0", "1", "editor", "0", "3", "editor", "0", "")
        Assert.Contains("[.NET (777)] Hello from VB.NET", shown)
        Dim inserted As Guid
        ' Editor text parsing as a single Guid means only the "1" item inserted text.
        Assert.True(Guid.TryParse(host.Editor.Text, inserted))
        Assert.NotEqual(Guid.Empty, inserted)
        Assert.Contains("[Вызов SuperScript] Это заготовка на будущее...", shown)
    End Sub

    <Fact>
    Public Sub EditorMenuInsertDateInsertsThePickedDateOnOkAndTheTimeOnCancel()
        Dim picked As New Date(2024, 2, 29)
        Dim format As String = Nothing
        Dim pressOk As Boolean = True
        ' A WinForms timer ticks on the UI message loop, which the modal dialog keeps running, so
        ' it can answer the dialog while Typed waits.
        Dim closer As New Timer() With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    For Each dialog As dtpick In Application.OpenForms.OfType(Of dtpick)().ToList()
                                        ' Saved so the Cancel result can be parsed with the same
                                        ' format.
                                        format = dialog.picker.CustomFormat
                                        If pressOk Then
                                            dialog.picker.Value = picked
                                            dialog.AcceptButton.PerformClick()
                                        Else
                                            ' Closing without a button gives the dialog's Cancel
                                            ' result.
                                            dialog.Close()
                                        End If
                                    Next
                                End Sub
        closer.Start()
        Typed("editor", "0", "2")
        Dim okText As String = host.Editor.Text
        pressOk = False
        Typed("editor", "0", "2")
        closer.Stop()
        ' New DateTimeFormatInfo() is culture-invariant, so OK must insert e.g. "Thursday, 29
        ' February 2024".
        Assert.Equal(picked.ToString(New Globalization.DateTimeFormatInfo().LongDatePattern), okText)
        Dim cancelText As String = host.Editor.Text
        ' Cancel inserts the current time, so it must fall within the last minute.
        Assert.InRange(Date.ParseExact(cancelText, format, Nothing), Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub GuidPutsANewGuidOnTheClipboardOrForEmptyInAnyCaseTheEmptyGuid()
        Typed("guid:")
        Assert.NotEqual(Guid.Empty, Guid.Parse(host.Clipboard))
        Typed("guid:eMPTY")
        Assert.Equal(Guid.Empty.ToString(), host.Clipboard)
    End Sub

    <Fact>
    Public Sub Md5nWritesTheDigestFileOrTestsOneAndWithNoNameWorksOnThePanel()
        ' Stale digest for the empty b.txt, an empty digest file, and a digest file with no d.txt
        ' beside it.
        File.WriteAllText("b.txt.md5dig", AbcMd5)
        File.WriteAllText("c.txt", "")
        File.WriteAllText("c.txt.md5dig", "")
        File.WriteAllText("d.txt.md5dig", AbcMd5)
        Dim shown As String = Typed("md5n:a.txt", "md5n:a.txt.md5dig", "md5n:b.txt.md5dig", "md5n:c.txt.md5dig",
                                    "md5n:d.txt.md5dig", "md5n:nope", "cursor b.txt", "md5n:")
        Assert.Equal(AbcMd5, File.ReadAllText("a.txt.md5dig"))
        Assert.Contains("Clipboard: " & AbcMd5, shown)
        Assert.Contains("[md5.NET] Test for file [a.txt] successful", shown)
        Assert.Contains("[md5.NET] Test for file [b.txt] failed", shown)
        Assert.Contains("[md5.NET] File [c.txt.md5dig] contains no digest", shown)
        Assert.Contains("[md5.NET] File [d.txt] not found", shown)
        Assert.Contains("[md5.NET] File [nope] not found", shown)
        ' The final "md5n:" with the cursor on b.txt replaced the stale digest.
        Assert.Equal(EmptyMd5, File.ReadAllText("b.txt.md5dig"))
    End Sub

    <Fact>
    Public Sub Js7RunsTheFileOrTheTextAndShowsAnErrorAndGoesOn()
        File.WriteAllText("script.js", "Far.Msg(File.ReadAllText('a.txt'), 'from file')")
        Dim shown As String = Typed("js7:script.js", "js7:Far.Msg('hi', 'T')", "js7:nosuch()",
                                    "js7:Far.Clipboard = Guid.Empty.ToString()")
        Assert.Contains("[from file] abc", shown)
        Assert.Contains("[T] hi", shown)
        ' The script after the error still ran and set the clipboard, showing the error does not
        ' stop input processing.
        Assert.Matches("== Error! ==\n\| \S.*nosuch is not defined\n", shown)
        Assert.Equal(Guid.Empty.ToString(), host.Clipboard)
    End Sub
End Class

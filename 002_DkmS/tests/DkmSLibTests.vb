''' <summary>
''' Checks two DkmSLib helpers: md5File returns a digest text for an existing file and an empty
''' string once it is deleted, and GetGuid returns Guid.Empty for "empty" in any letter case but a
''' fresh nonzero Guid on each other call.
''' </summary>
Public Class DkmSLibTests

    <Fact>
    Public Sub Md5FileGivesTheDigestTextOrEmptyForAnAbsentFile()
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, "abc")
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", DkmSLib.md5File(path))
        IO.File.Delete(path)
        Assert.Equal("", DkmSLib.md5File(path))
    End Sub

    <Fact>
    Public Sub GetGuidGivesEmptyForEmptyInAnyCaseAndANewGuidForOtherText()
        Assert.Equal(Guid.Empty, DkmSLib.GetGuid("eMPTY"))
        Dim first As Guid = DkmSLib.GetGuid("Empty!")
        Assert.NotEqual(Guid.Empty, first)
        Assert.NotEqual(first, DkmSLib.GetGuid("Empty!"))
    End Sub
End Class

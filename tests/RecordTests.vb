''' <summary>
''' Checks the export history and the naming of key records. Appended entries come back from Search
''' newest first, matched without regard to case against export ID, recipient and source path, even
''' when those values contain commas or quotes; output path and hash are never matched. New export
''' IDs are three groups of four characters drawn from an alphabet without I, O, 0 and 1. RecordPath
''' turns an ID into a .vwmkey path under KeyDirectory and rejects a leading "../", a trailing slash
''' or a line break.
''' </summary>
Public Class RecordTests
    <Fact>
    Public Sub HistorySearchMatchesIdRecipientAndSourceNewestFirst()
        ' Reading Root first moves the history file into the test folder.
        Assert.NotNull(Root)
        HistoryRepository.Append("AAAA-BBBB-CCC1", "Kim, ""Studio""", "/videos/first.mp4", "/out/ZZOUTPUTZZ.mp4", "ZZHASHZZ")
        HistoryRepository.Append("AAAA-BBBB-CCC2", "Lee", "/videos/second, cut.mp4", "/out/other.mp4", "hash")
        Assert.Equal({"AAAA-BBBB-CCC2", "AAAA-BBBB-CCC1"}, HistoryRepository.Search("aaaa-bbbb").Select(Function(entry) entry.ExportId))
        Dim quoted = HistoryRepository.Search("KIM, ""studio").Single()
        Assert.Equal("Kim, ""Studio""", quoted.Recipient)
        Assert.Equal("/videos/first.mp4", quoted.SourceFile)
        Assert.Equal("AAAA-BBBB-CCC2", HistoryRepository.Search("SECOND, CUT").Single().ExportId)
        Assert.Empty(HistoryRepository.Search("zzoutputzz"))
        Assert.Empty(HistoryRepository.Search("ZZHASHZZ"))
    End Sub

    <Fact>
    Public Sub NewExportIdsAreAcceptedAsKeyNamesButPathsAreNot()
        Dim id = HistoryRepository.NewExportId()
        Assert.Matches("^[A-HJ-NP-Z2-9]{4}-[A-HJ-NP-Z2-9]{4}-[A-HJ-NP-Z2-9]{4}$", id)
        Assert.Equal(IO.Path.Combine(InvisibleWatermark.KeyDirectory, id & ".vwmkey"), InvisibleWatermark.RecordPath(id))
        For Each unsafe In {"../AA-BBBB-CCCC", "AAAA-BBBB-CCC/", "AAAA-BBBB-CCCC" & vbLf}
            Assert.Throws(Of ArgumentException)(Function() InvisibleWatermark.RecordPath(unsafe))
        Next
    End Sub
End Class

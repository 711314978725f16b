<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test drives the real form on a reader file of its own, ticking it as its timer would.
Public Class ShowUidTests
    Implements IDisposable

    ReadOnly Reader As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ReadOnly ShowUid As ShowUidMain

    Public Sub New()
        ' The variable is process-wide, which is why the assembly turns off parallel test runs; it
        ' is set before the form is built so it is already in place for the first tick.
        Environment.SetEnvironmentVariable("SPROX_READER", Reader)
        ShowUid = New ShowUidMain()
        ShowUid.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ShowUid.Dispose()
        ' File.Delete does not throw when the file is already gone, for example after a test has
        ' unplugged the reader itself.
        File.Delete(Reader)
    End Sub

    ' Plugs the reader in with these cards in its field.
    Sub PutOnReader(ParamArray cards As String())
        ' The firmware line is always written first, so calling this with no cards leaves a reader
        ' with an empty field.
        File.WriteAllLines(Reader, {"firmware test 1.0"}.Concat(cards))
    End Sub

    Sub Tick()
        ' Calls the private timer handler directly, with no sender and empty arguments, so each
        ' test decides exactly when a poll happens.
        GetType(ShowUidMain).GetMethod("tmrWork_Tick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ShowUid, {Nothing, EventArgs.Empty})
    End Sub

    Function Shown() As String()
        ' The order matches the expected arrays in the tests: status, serial number, info, ATS
        ' label, ATS value.
        Return {ShowUid.eStatus.Text, ShowUid.eSnr.Text, ShowUid.eInfo.Text, ShowUid.lbAts.Text, ShowUid.eAts.Text}
    End Function

    Function ReaderActive() As Boolean
        Return GetType(ShowUidMain).GetField("ReaderActive", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ShowUid)
    End Function

    <Fact>
    Public Sub NoReaderIsTriedAgainAtEachTick()
        Tick()
        Tick()
        Assert.Equal("", ShowUid.eStatus.Text)
        PutOnReader()
        Tick()
        Tick()
        Assert.Equal("No card on the reader", ShowUid.eStatus.Text)
    End Sub

    <Fact>
    Public Sub TypeACardShowsUidAtqSakAndAts()
        ' Each card line in the reader file holds a type digit, the UID, ATQ, SAK and ATS. ATQ
        ' 0400 shows as 0004, with its two bytes swapped.
        PutOnReader("1 A1B2C3D4 0400 20 0578807002")
        Tick()
        Tick()
        Assert.Equal({"ISO/IEC 14443-A card found", "A1B2C3D4", "ATQ=0004 SAK=20", "ATS", "0578807002"}, Shown())
        PutOnReader("1 04C1D2E3 4400 08")
        ' Swapping cards later needs only one tick. SAK 08 brings no ATS, so the label reads Not
        ' T=CL.
        Tick()
        Assert.Equal({"ISO/IEC 14443-A card found", "04C1D2E3", "ATQ=0044 SAK=08", "Not T=CL", ""}, Shown())
    End Sub

    <Fact>
    Public Sub TypeBCardShowsPupiFullAtqbAndAttribAnswer()
        ' The serial field shows 50 followed by the first four PUPI bytes, 11223344. The info
        ' field shows 50 before the whole ATQB.
        PutOnReader("2 1122334455667788007185 10")
        Tick()
        Tick()
        Assert.Equal({"ISO/IEC 14443-B card found", "5011223344", "501122334455667788007185", "ATS", "10"}, Shown())
    End Sub

    <Fact>
    Public Sub OtherCardShowsItsSerialNumberOnly()
        PutOnReader("4 E007000012345678")
        Tick()
        Tick()
        Assert.Equal("ISO/IEC 15693 card found", ShowUid.eStatus.Text)
        Assert.Equal("E007000012345678", ShowUid.eSnr.Text)
        Assert.True(ShowUid.eSnr.Visible)
        Assert.False(ShowUid.eInfo.Visible Or ShowUid.eAts.Visible)
    End Sub

    <Fact>
    Public Sub CardTakenOffHidesItAndPollsFaster()
        PutOnReader("1 A1B2C3D4 0400 20 0578807002")
        Tick()
        Tick()
        ' The poll interval is 1000 ms while a card is present and falls back to 100 ms once the
        ' field is empty.
        Assert.Equal(1000, ShowUid.tmrWork.Interval)
        PutOnReader()
        Tick()
        Assert.Equal("No card on the reader", ShowUid.eStatus.Text)
        Assert.False(ShowUid.lbSnr.Visible Or ShowUid.eSnr.Visible Or ShowUid.lbInfo.Visible Or ShowUid.eInfo.Visible Or ShowUid.lbAts.Visible Or ShowUid.eAts.Visible)
        Assert.Equal(100, ShowUid.tmrWork.Interval)
    End Sub

    <Fact>
    Public Sub LostReaderIsClosedAndOpenedAgain()
        PutOnReader()
        Tick()
        Tick()
        File.Delete(Reader)
        Tick()
        Assert.False(ReaderActive())
        Tick()
        Assert.False(ReaderActive())
        PutOnReader()
        Tick()
        Assert.True(ReaderActive())
    End Sub
End Class

''' <summary>
''' Tests a listening Wrapper's card commands against the file-backed card terminal. Each test
''' builds reader folders, points CARD_READERS at them, sends commands through a Peer and compares
''' the answers in order. Readers sort by name, so in TwoCards reader 0 is "12" and reader 1 is "a".
''' Answers starts a fresh Wrapper for each call, so each test sees the folders set just before it.
''' </summary>
Public Class CardTests
    ''' <summary>Makes a card terminal folder from pairs of "reader/file" and text, and points CARD_READERS at it.</summary>
    Private Shared Sub Terminal(ParamArray Files() As String)
        Dim Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Root)
        ' Files alternates path and content, so index i is a path and i + 1 is its text; the
        ' reader's folder is created before its file is written.
        For i As Integer = 0 To Files.Length - 1 Step 2
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Root, Files(i))))
            File.WriteAllText(Path.Combine(Root, Files(i)), Files(i + 1))
        Next
        ' Each call makes a new random root, so Terminal() with no pairs leaves a terminal with no
        ' readers at all.
        Environment.SetEnvironmentVariable("CARD_READERS", Root)
    End Sub

    ''' <summary>Reader 0, "12", holds a card with PIN 1234; reader 1, "a", one without a PIN.</summary>
    Private Shared Sub TwoCards()
        Terminal("12/serial", "222", "12/pin", "1234", "12/1.xml", "<p> & vbCrLf & <q/>",
                 "a/serial", "111", "a/1.xml", "<a/>", "a/1.txt", "A text", "a/1.csv", "A;csv")
    End Sub

    ''' <summary>Sends each command to a listening Wrapper and returns the answers.</summary>
    Private Shared Function Answers(ParamArray Commands() As String) As String()
        Dim Bridge As Wrapper = Nothing
        Using p As Peer = Peer.Listening(Bridge)
            ' Assigning to Answers sets the result, and CloseAll still runs after the peer has
            ' closed.
            Answers = Commands.Select(Function(c) p.Ask(c)).ToArray()
        End Using
        Bridge.CloseAll()
    End Function

    <Fact>
    Public Sub Readers_ListsTheReaderNames()
        Terminal("desk/serial", "1", "mobile/1.txt", "x")
        Assert.Equal({"desk" & vbCrLf & "mobile"}, Answers("c:readers"))
        ' The empty terminal is expected to answer NoReader rather than an empty list.
        Terminal()
        Assert.Equal({"NoReader"}, Answers("c:readers"))
    End Sub

    <Fact>
    Public Sub Serials_ListsTheCardsPresent()
        Terminal("a/serial", "11", "b/1.txt", "x", "c/serial", "33")
        ' Reader b has no serial file, so it is left out and only the two serials remain.
        Assert.Equal({"11" & vbCrLf & "33"}, Answers("c:serials"))
        Terminal("b/1.txt", "x")
        Assert.Equal({"NoCard"}, Answers("c:serials"))
    End Sub

    <Fact>
    Public Sub Egk_ReadsTheRecordWithOrWithoutPin()
        TwoCards()
        Assert.Equal({"<a/>", "<p> & vbCrLf & <q/>", "<p>" & vbCrLf & "<q/>", "<p>" & vbCrLf & "<q/>", "NoData", "NoData"},
                     Answers("c:egk:1:1:", "c:xml:1:0:", "c:egk:1:0:1234", "c:egk:1:12:1234", "c:egk:1:0:9999", "c:egk:2:1:"))
    End Sub

    <Fact>
    Public Sub B64_EncodesTheRecord()
        TwoCards()
        Assert.Equal({Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("<p>" & vbCrLf & "<q/>")), "NoData"},
                     Answers("c:b64:1:0:1234", "c:b64:1:0:9999"))
    End Sub

    <Fact>
    Public Sub RecordAndCsv_ReadThePlainRecords()
        TwoCards()
        Assert.Equal({"A text", "A;csv", "NoData"}, Answers("c:record:1:1", "c:csv:1:1", "c:record:1:0"))
    End Sub
End Class

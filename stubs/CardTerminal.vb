' Stand-in for the card terminal behind the two reader components, a device: its state is the
' folder named by the environment variable CARD_READERS. Each sub-folder is a reader, readers 0, 1,
' 2, ... in name order; a reader holding a card has a file serial, may have pin, and holds the
' card's records as <SFID>.txt, <SFID>.csv and <SFID>.xml.
Friend Module CardTerminal
    ''' <summary>The readers' folders in name order; none when CARD_READERS is unset or missing.</summary>
    Function Readers() As String()
        Dim Folder As String = Environment.GetEnvironmentVariable("CARD_READERS")
        If Not Directory.Exists(Folder) Then Return {}
        Dim List() As String = Directory.GetDirectories(Folder)
        Array.Sort(List, StringComparer.Ordinal)
        Return List
    End Function

    ''' <summary>The trimmed text of file Name in reader Index's folder; "" when either is missing.</summary>
    Function Card(Index As Integer, Name As String) As String
        Dim List() As String = Readers()
        If Index < 0 Or Index >= List.Length Then Return ""
        Dim File As String = Path.Combine(List(Index), Name)
        If Not IO.File.Exists(File) Then Return ""
        Return IO.File.ReadAllText(File).Trim()
    End Function
End Module

Namespace HealthData
    ''' <summary>Stand-in for the reader driver's COM component HealthData.hdclass.</summary>
    <ProgId("HealthData.hdclass")>
    Public Class hdclass
        ''' <summary>The number of readers; 0 marks the component unusable.</summary>
        Public ReadOnly Property info As Integer
            Get
                Return Readers().Length
            End Get
        End Property

        Public Function Record(SFID As Integer, Reader As Integer) As String
            Return Card(Reader, SFID & ".txt")
        End Function

        Public Function RecordCSV(SFID As Integer, Reader As Integer) As String
            Return Card(Reader, SFID & ".csv")
        End Function

        Public Function XMLRecord(SFID As Integer, Reader As Integer) As String
            Return Card(Reader, SFID & ".xml")
        End Function
    End Class
End Namespace

Namespace aloahacsp
    ''' <summary>
    ''' Stand-in for the reader driver's COM component aloahacsp.selravio_csp: select a reader, verify
    ''' the card's PIN, read a record, list serials and readers.
    ''' </summary>
    <ProgId("aloahacsp.selravio_csp")>
    Public Class selravio_csp
        Private Reader As Integer = -1
        Private Verified As Boolean = False
        Public Property CertType As Integer

        ''' <summary>The number of readers; 0 marks the component unusable.</summary>
        Public ReadOnly Property info As Integer
            Get
                Return Readers().Length
            End Get
        End Property

        ''' <summary>Selects reader Index; True when it exists.</summary>
        Public Function set_reader(Index As Integer) As Boolean
            disconnect()
            If Index >= 0 And Index < info Then Reader = Index
            Return Reader >= 0
        End Function

        ''' <summary>Selects the reader named Name; True when it exists.</summary>
        Public Function connect(Name As String) As Boolean
            disconnect()
            Reader = Array.FindIndex(Readers(), Function(Folder) Path.GetFileName(Folder) = Name)
            Return Reader >= 0
        End Function

        ''' <summary>True when PIN is the selected card's PIN; DataOut, Flag and Mode are not used.</summary>
        Public Function verify_password(PIN As String, ByRef DataOut As String, Flag As Boolean, Mode As Integer) As Boolean
            Dim CardPin As String = Card(Reader, "pin")
            Verified = CardPin <> "" And CardPin = PIN
            Return Verified
        End Function

        ''' <summary>The selected card's record SFID; "" before the right PIN where the card has one.</summary>
        Public Function get_eGK_Data(SFID As Integer) As String
            If Card(Reader, "pin") <> "" And Not Verified Then Return ""
            Return Card(Reader, SFID & ".xml")
        End Function

        ''' <summary>The serials of the cards present.</summary>
        Public Function GetSerialNumbers() As String()
            Return Enumerable.Range(0, info).Select(Function(i) Card(i, "serial")).Where(Function(s) s <> "").ToArray()
        End Function

        ''' <summary>The reader names.</summary>
        Public Function get_readerarray() As String()
            Return Readers().Select(Function(Folder) Path.GetFileName(Folder)).ToArray()
        End Function

        ''' <summary>Ends the selection.</summary>
        Public Sub disconnect()
            Reader = -1
            Verified = False
        End Sub
    End Class
End Namespace

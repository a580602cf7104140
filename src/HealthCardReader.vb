Class HealthCardReader
    ''' <summary>
    ''' Reads record SFID through the HealthData.hdclass component, using RecordCSV instead of
    ''' Record when UseCSV is set. The read happens only when the component was created, reports
    ''' a positive info and no error is pending. Otherwise the empty string is returned.
    ''' </summary>
    Shared Function get_record(SFID As Integer, Optional Reader As String = "", Optional UseCSV As Boolean = False) As String
        On Error Resume Next
        Dim resp As String = ""
        Dim MyCSP As Object = Nothing
        ' A missing or empty Reader falls back to "0", so CInt always gets a numeric string
        ' and reader index 0 is used.
        If Reader Is Nothing Then Reader = "0"
        If Reader = "" Then Reader = "0"
        MyCSP = CreateObject("HealthData.hdclass")
        If MyCSP Is Nothing = False Then
            If MyCSP.info > 0 Then
                ' Under On Error Resume Next a failed creation or info lookup does not stop
                ' execution, so Err.Number is what keeps the read from running after such a
                ' failure.
                If Err.Number = 0 Then
                    If Not UseCSV Then
                        resp = MyCSP.Record(SFID, CInt(Reader))
                    Else
                        resp = MyCSP.RecordCSV(SFID, CInt(Reader))
                    End If
                    ' Drops the component reference and forces a collection so the object is
                    ' not kept alive until some later collection.
                    MyCSP = Nothing
                    System.GC.Collect()
                End If
            End If
        End If
        If resp Is Nothing Then resp = ""
        Err.Clear()
        Return resp
    End Function
    ''' <summary>
    ''' Without a PIN, returns XMLRecord from HealthData.hdclass when that component is usable.
    ''' With a PIN, or when that component is unusable or its read fails, uses
    ''' aloahacsp.selravio_csp instead: connect, optionally verify the PIN, read, then disconnect.
    ''' </summary>
    Shared Function get_eGK_Data(SFID As Integer, Optional Reader As String = "", Optional PIN As String = "") As String
        On Error Resume Next
        Dim InitCom As Boolean = False
        Dim resp As String = ""
        Dim MyCSP1 As Object = Nothing
        Dim ok As Boolean
        If Reader Is Nothing Then Reader = "0"
        If Reader = "" Then Reader = "0"
        ' Only an empty or whitespace PIN tries the HealthData path; any other PIN leaves ok
        ' False and goes straight to selravio_csp.
        If Trim(PIN) = "" Or PIN Is Nothing Then
            MyCSP1 = CreateObject("HealthData.hdclass")
            If MyCSP1 Is Nothing = False Then
                If MyCSP1.info > 0 Then
                    If Err.Number = 0 Then
                        ok = True
                    End If
                End If
            End If
        End If

        If ok = True Then
            resp = MyCSP1.XMLRecord(SFID, CInt(Reader))
            If Err.Number <> 0 Then ok = False
            MyCSP1 = Nothing
            System.GC.Collect()
        End If
        If ok = False Then
            Dim MyCSP As Object = CreateObject("aloahacsp.selravio_csp")
            MyCSP1 = Nothing
            ' Clears errors left by the first attempt so the Err.Number check below reflects
            ' only this component.
            Err.Clear()
            If MyCSP Is Nothing = False And MyCSP.info > 0 Then
                If Err.Number = 0 Then
                    If InitCom = False Then
                        ' A one-character Reader such as "3" is an index for set_reader.
                        ' Anything longer, such as "12" or a reader name, is passed to connect
                        ' as text.
                        If Reader.Length = 1 Then
                            InitCom = MyCSP.set_reader(CInt(Reader))
                        Else
                            InitCom = MyCSP.connect(Reader)
                        End If
                    End If
                    If InitCom = True Then
                        If Trim(PIN) <> "" Then
                            Dim DataOut As String = ""
                            MyCSP.CertType = 1
                            ' The return value and DataOut of verify_password are not
                            ' inspected, so get_eGK_Data runs whatever the verification
                            ' result.
                            MyCSP.verify_password(PIN, DataOut, False, 2)
                        End If
                        resp = MyCSP.get_eGK_Data(SFID)
                    End If
                    If resp Is Nothing Then resp = ""
                    ' Turns literal vbCrLf markers joined by & or + into real line breaks.
                    ' Spaced forms go first so their spaces vanish with them, e.g. "A & vbCrLf
                    ' & B" becomes "A", CR LF, "B".
                    resp = Replace(resp, " &vbCrLf& ", vbCrLf)
                    resp = Replace(resp, " & vbCrLf & ", vbCrLf)
                    resp = Replace(resp, "&vbCrLf& ", vbCrLf)
                    resp = Replace(resp, "&vbCrLf&", vbCrLf)

                    resp = Replace(resp, " +vbCrLf+ ", vbCrLf)
                    resp = Replace(resp, " + vbCrLf + ", vbCrLf)
                    resp = Replace(resp, "+vbCrLf+ ", vbCrLf)
                    resp = Replace(resp, "+vbCrLf+", vbCrLf)
                End If
                ' Runs whenever the component was created, even if connecting or reading
                ' failed.
                MyCSP.disconnect()
                MyCSP = Nothing
                System.GC.Collect()
            End If
        End If
        If resp Is Nothing Then resp = ""
        Err.Clear()
        Return resp
    End Function
    ''' <summary>
    ''' Returns the serial numbers from selravio_csp, one per line joined with CR LF, or an empty
    ''' string when the component is unusable.
    ''' </summary>
    Shared Function CardSerials() As String
        On Error Resume Next
        Dim resp As String = ""
        Dim MyCSP As Object = CreateObject("aloahacsp.selravio_csp")
        Err.Clear()

        If MyCSP Is Nothing = False And MyCSP.info > 0 Then
            If Err.Number = 0 Then
                resp = Join(MyCSP.GetSerialNumbers, vbCrLf)
            End If
            MyCSP.disconnect()
            MyCSP = Nothing
            System.GC.Collect()
        End If
        Err.Clear()
        Return resp
    End Function
    ''' <summary>
    ''' Returns the reader list from get_readerarray, one per line, with the same create, check
    ''' and disconnect steps as CardSerials.
    ''' </summary>
    Shared Function Readers() As String
        On Error Resume Next
        Dim resp As String = ""
        Dim MyCSP As Object = CreateObject("aloahacsp.selravio_csp")
        Err.Clear()
        If MyCSP Is Nothing = False And MyCSP.info > 0 Then
            If Err.Number = 0 Then
                resp = Join(MyCSP.get_readerarray, vbCrLf)
            End If
            MyCSP.disconnect()
            MyCSP = Nothing
            System.GC.Collect()
        End If
        Err.Clear()
        Return resp
    End Function
End Class

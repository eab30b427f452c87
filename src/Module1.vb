Imports PCSC.Monitoring
Imports PCSC
Imports PCSC.Iso7816

Module Module1
    Private ReadOnly _contextFactory As IContextFactory = ContextFactory.Instance
    Dim _hContext As ISCardContext
    Dim readerList As String()
    Dim monitors As List(Of ISCardMonitor)

    Sub Main()
        StartMonitors()
        Dim processes() As Process
        While True
            processes = Process.GetProcessesByName("smartcardreader")
            Console.WriteLine($"smartcardreader.exe: {processes.Length}")
            ' Another running copy makes this one exit, so only one instance keeps writing the
            ' value.
            If processes.Length > 1 Then Exit Sub

            processes = Process.GetProcessesByName("velroro")
            Console.WriteLine($"velroro.exe: {processes.Length}")
            ' Exits once the accounting application is no longer running.
            If processes.Length = 0 Then Exit Sub

            Threading.Thread.Sleep(1000)
            Console.WriteLine($"reader count: {readerList.Count}")
            If readerList.Count <= 0 Then StartMonitors()
            Console.WriteLine($"monitor count: {If(IsNothing(monitors), 0, monitors.Count)}")

            ' Export state
            For Each monitor In monitors
                If monitor.Monitoring Then
                    Console.WriteLine($"{monitor.GetReaderName(0)} state: {[Enum].GetName(GetType(SCRState), monitor.GetCurrentState(0))}")
                    ' A monitor in this state lost its reader, so readers and monitors are
                    ' rebuilt.
                    If monitor.GetCurrentState(0) = (SCRState.Ignore Or SCRState.Unavailable) Then StartMonitors()
                End If
            Next
        End While

    End Sub

    Private Function LoadReaderList()
        Try
            _hContext = Nothing
            _hContext = _contextFactory.Establish(SCardScope.System)
            readerList = _hContext.GetReaders()
            ' The context is only needed to list readers, so it is released at once.
            _hContext.Release()
            Return True
        Catch
            _hContext?.Release()
            ' An empty list on failure lets Main retry on its next one-second pass.
            readerList = New String() {}
            Return False
        End Try
    End Function
    Private Sub StartMonitors()
        LoadReaderList()
        ' Clearing first keeps monitors(index) paired with readerList(index), and creates the list
        ' on first use.
        CloseMonitors()
        Dim factory As MonitorFactory = MonitorFactory.Instance
        ' Iterate over every connected reader and
        ' start a dedicated monitoring thread
        For index = 0 To readerList.Count - 1
            monitors.Add(factory.Create(SCardScope.System))
            AddHandler monitors(index).CardInserted,
                Sub(sender, args)
                    ReadCard()
                    ' Here you could design an Identification and/or Authentication process, e.g.,
                    ' look-up the public key inside a certificate (ATR match the CN) received from the smartcard
                    ' (you have to read the appropriate file/s from the card into small chunks) and verify
                    ' a message with that public key with a private key on the card. Here we don't use
                    ' any connection parameters.
                End Sub

            monitors(index).Start(readerList(index))
        Next
    End Sub

    Private Sub CloseMonitors()
        If IsNothing(monitors) Then
            monitors = New List(Of ISCardMonitor)
        Else
            If monitors.Count = 0 Then Exit Sub
            For Each monitor In monitors
                monitor.Cancel()
                monitor.Dispose()
            Next
            monitors = New List(Of ISCardMonitor)
        End If
    End Sub

    Private Sub ReadCard()
        ' Every reader is queried, not only the one that raised the event. Readers without a card
        ' throw, and the empty Catch skips them.
        For index = 0 To readerList.Count - 1
            Try
                Using context As ISCardContext = _contextFactory.Establish(SCardScope.System)
                    Using reader = context.ConnectReader(readerList(index), SCardShareMode.Shared,
                                     SCardProtocol.T0 Or SCardProtocol.T1)

                        Dim sendPci As IntPtr
                        Dim receivePci As SCardPCI
                        Dim receiveBuffer As Byte()
                        Dim bytesReceived As Integer

                        Dim sendBuffer As Byte()

                        ' Sends an APDU to get the card's UID.
                        sendBuffer = {&HFF, &HCA, &H0, &H0, &H7}
                        sendPci = SCardPCI.GetPci(reader.Protocol)
                        receivePci = New SCardPCI()
                        receiveBuffer = New Byte(255) {}
                        bytesReceived = reader.Transmit(
                                       sendPci, ' Protocol Control Information (T0, T1 or Raw)
                                       sendBuffer, ' IN | Data to be send
                                       sendBuffer.Length, ' Length of the data to be send
                                       receivePci, ' Returned Protocol Control Information
                                       receiveBuffer, ' OUT | Data buffer for incoming data
                                       receiveBuffer.Length ' Length of the incoming data
                                   )
                        ' GetData returns only the payload, without the two status bytes.
                        Dim responseApdu = New ResponseApdu(receiveBuffer, bytesReceived, IsoCase.Case2Short, reader.Protocol)
                        Dim res = BitConverter.ToString(responseApdu.GetData())
                        res = res.Replace("-", "")
                        ' Counts leading '0' hex digits, used below to trim the short form.
                        Dim zeroCount = 0
                        If res <> "" Then
                            For Each c In res
                                If c = "0"c Then
                                    zeroCount += 1
                                Else
                                    Exit For
                                End If
                            Next
                        End If
                        ' Worked example: "00A1B2000000" has only zeros from index 6, so it keeps
                        ' "00A1B2" and drops the 2 leading zeros to get "A1B2". Otherwise the last
                        ' 6 hex digits are cut off.
                        If res.Substring(6) = "000000" Then
                            res = res.Substring(0, 6)
                            res = res.Substring(zeroCount)
                        Else
                            res = res.Substring(0, res.Length - 6)
                        End If

                        Console.WriteLine(res)

                        ' The "&H" prefix makes CLng parse the text as hexadecimal, e.g. "A1B2"
                        ' becomes 41394.
                        Console.WriteLine(CLng($"&H{res}"))

                        ' This runs once per reader that answers, so with several cards present
                        ' the last reader in the list wins.
                        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\VB And VBA Program Settings\VELRORO9001_IVS\PARAMETRAI", "SYS_DarRegistered(kodas)", CLng($"&H{res}"))
                    End Using
                End Using
            Catch ex As Exception
            End Try
        Next
    End Sub

End Module

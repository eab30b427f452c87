' Stand-in for the PCSC and PCSC.Iso7816 packages, which no registry here serves: what Module1
' calls, handed on to pcsc-lite, whose DWORD and LONG are C longs, so IntPtr carries them.

Public Enum SCardScope
    System = 2
End Enum

Public Enum SCardShareMode
    [Shared] = 2
End Enum

<Flags>
Public Enum SCardProtocol
    T0 = 1
    T1 = 2
End Enum

<Flags>
Public Enum SCRState
    Ignore = &H1
    Unavailable = &H8
    Empty = &H10
    Present = &H20
End Enum

Public Interface IContextFactory
    Function Establish(scope As SCardScope) As ISCardContext
End Interface

Public Interface ISCardContext
    Inherits IDisposable
    Function GetReaders() As String()
    Function ConnectReader(name As String, mode As SCardShareMode, protocol As SCardProtocol) As CardReader
    Sub Release()
End Interface

Public Class ContextFactory
    Implements IContextFactory
    Public Shared ReadOnly Instance As IContextFactory = New ContextFactory()

    Public Function Establish(scope As SCardScope) As ISCardContext Implements IContextFactory.Establish
        Return New SCardContext(scope)
    End Function
End Class

Friend Module Native
    Declare Function SCardEstablishContext Lib "libpcsclite.so.1" (scope As IntPtr, r1 As IntPtr, r2 As IntPtr, ByRef context As IntPtr) As Integer
    Declare Function SCardReleaseContext Lib "libpcsclite.so.1" (context As IntPtr) As Integer
    Declare Function SCardListReaders Lib "libpcsclite.so.1" (context As IntPtr, groups As IntPtr, readers As Byte(), ByRef length As IntPtr) As Integer
    Declare Function SCardConnect Lib "libpcsclite.so.1" (context As IntPtr, reader As String, mode As IntPtr, protocols As IntPtr, ByRef card As IntPtr, ByRef protocol As IntPtr) As Integer
    Declare Function SCardDisconnect Lib "libpcsclite.so.1" (card As IntPtr, disposition As IntPtr) As Integer
    Declare Function SCardTransmit Lib "libpcsclite.so.1" (card As IntPtr, sendPci As IntPtr, send As Byte(), sendLength As IntPtr, receivePci As IntPtr, receive As Byte(), ByRef receiveLength As IntPtr) As Integer
    Declare Function SCardGetStatusChange Lib "libpcsclite.so.1" (context As IntPtr, timeout As IntPtr, <[In], Out> states As ReaderState(), count As IntPtr) As Integer
    Declare Function SCardCancel Lib "libpcsclite.so.1" (context As IntPtr) As Integer

    Structure ReaderState
        Public Reader As String
        Public UserData, CurrentState, EventState, AtrLength As IntPtr
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=33)> Public Atr As Byte()
    End Structure

    ' A PC/SC error throws, as the callers' Catch blocks expect.
    Sub Check(result As Integer)
        If result <> 0 Then Throw New Exception($"PC/SC error 0x{result:X8}")
    End Sub

    Function Establish(scope As SCardScope) As IntPtr
        Dim context As IntPtr
        Check(SCardEstablishContext(New IntPtr(scope), IntPtr.Zero, IntPtr.Zero, context))
        Return context
    End Function
End Module

Friend Class SCardContext
    Implements ISCardContext
    ReadOnly handle As IntPtr

    Sub New(scope As SCardScope)
        handle = Establish(scope)
    End Sub

    Public Function GetReaders() As String() Implements ISCardContext.GetReaders
        Dim length As IntPtr
        Check(SCardListReaders(handle, IntPtr.Zero, Nothing, length))
        Dim buffer(length.ToInt32() - 1) As Byte
        Check(SCardListReaders(handle, IntPtr.Zero, buffer, length))
        Return Encoding.UTF8.GetString(buffer).Split({ChrW(0)}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Public Function ConnectReader(name As String, mode As SCardShareMode, protocol As SCardProtocol) As CardReader Implements ISCardContext.ConnectReader
        Dim card, active As IntPtr
        Check(SCardConnect(handle, name, New IntPtr(mode), New IntPtr(protocol), card, active))
        Return New CardReader With {.card = card, .Protocol = CType(active.ToInt32(), SCardProtocol)}
    End Function

    Public Sub Release() Implements ISCardContext.Release, IDisposable.Dispose
        Check(SCardReleaseContext(handle))
    End Sub
End Class

Public Class CardReader
    Implements IDisposable
    Friend card As IntPtr
    Public Property Protocol As SCardProtocol

    ' The receive PCI is optional in pcsc-lite, so none is asked for.
    Public Function Transmit(sendPci As IntPtr, send As Byte(), sendLength As Integer, receivePci As SCardPCI, receive As Byte(), receiveLength As Integer) As Integer
        Dim length As New IntPtr(receiveLength)
        Check(SCardTransmit(card, sendPci, send, New IntPtr(sendLength), IntPtr.Zero, receive, length))
        Return length.ToInt32()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SCardDisconnect(card, IntPtr.Zero)
    End Sub
End Class

Public Class SCardPCI
    Shared ReadOnly pcis As New Dictionary(Of SCardProtocol, IntPtr)

    ' A SCARD_IO_REQUEST {dwProtocol; cbPciLength} for the protocol, made once and kept.
    Public Shared Function GetPci(protocol As SCardProtocol) As IntPtr
        SyncLock pcis
            If Not pcis.ContainsKey(protocol) Then
                pcis(protocol) = Marshal.AllocHGlobal(2 * IntPtr.Size)
                Marshal.WriteIntPtr(pcis(protocol), New IntPtr(protocol))
                Marshal.WriteIntPtr(pcis(protocol), IntPtr.Size, New IntPtr(2 * IntPtr.Size))
            End If
            Return pcis(protocol)
        End SyncLock
    End Function
End Class

Namespace Monitoring
    Public Interface ISCardMonitor
        Inherits IDisposable
        Event CardInserted(sender As Object, e As EventArgs)
        ReadOnly Property Monitoring As Boolean
        Sub Start(readerName As String)
        Function GetReaderName(index As Integer) As String
        Function GetCurrentState(index As Integer) As SCRState
        Sub Cancel()
    End Interface

    Public Class MonitorFactory
        Public Shared ReadOnly Instance As New MonitorFactory()

        Public Function Create(scope As SCardScope) As ISCardMonitor
            Return New SCardMonitor With {.scope = scope}
        End Function
    End Class

    Friend Class SCardMonitor
        Implements ISCardMonitor
        Friend scope As SCardScope
        Dim context As IntPtr
        Dim reader As String
        Dim state As SCRState
        Dim cancelled As Boolean
        Public Event CardInserted(sender As Object, e As EventArgs) Implements ISCardMonitor.CardInserted
        Public Property Monitoring As Boolean Implements ISCardMonitor.Monitoring

        Public Sub Start(readerName As String) Implements ISCardMonitor.Start
            reader = readerName
            context = Establish(scope)
            Monitoring = True
            Dim thread As New Thread(AddressOf Watch) With {.IsBackground = True}
            thread.Start()
        End Sub

        ' Waits for each change of the reader until it fails or is cancelled. A short timeout
        ' brings the thread back to managed code, where the runtime can end it when Main returns.
        Sub Watch()
            Dim states = {New ReaderState With {.Reader = reader}}
            Dim result As Integer
            Do
                result = SCardGetStatusChange(context, New IntPtr(250), states, New IntPtr(1))
                If result <> 0 Then Continue Do
                Dim before = state
                ' The changed bit and the event counter in the upper 16 bits are no state.
                state = CType(states(0).EventState.ToInt64() And &HFFFD, SCRState)
                states(0).CurrentState = states(0).EventState
                If (state And SCRState.Present) <> 0 AndAlso (before And SCRState.Present) = 0 Then
                    RaiseEvent CardInserted(Me, EventArgs.Empty)
                End If
            Loop While Not cancelled AndAlso (result = 0 OrElse result = &H8010000A)
            Monitoring = False
            SCardReleaseContext(context)
        End Sub

        ''' <summary>
        ''' The index is ignored here and the single reader given to Start is returned, unlike the
        ''' library's monitor, which can watch several readers and gives the name of the reader at
        ''' that index.
        ''' </summary>
        Public Function GetReaderName(index As Integer) As String Implements ISCardMonitor.GetReaderName
            Return reader
        End Function

        ''' <summary>
        ''' The index is ignored here too: the state is the one Watch last read for the single
        ''' watched reader, whereas the library gives the state of the reader at that index.
        ''' </summary>
        Public Function GetCurrentState(index As Integer) As SCRState Implements ISCardMonitor.GetCurrentState
            Return state
        End Function

        Public Sub Cancel() Implements ISCardMonitor.Cancel, IDisposable.Dispose
            cancelled = True
            SCardCancel(context)
        End Sub
    End Class
End Namespace

Namespace Iso7816
    Public Enum IsoCase
        Case2Short = 2
    End Enum

    Public Class ResponseApdu
        ReadOnly data As Byte()

        Public Sub New(response As Byte(), length As Integer, isoCase As IsoCase, protocol As SCardProtocol)
            ' The last two bytes are the status word, SW1 SW2.
            data = response.Take(Math.Max(length - 2, 0)).ToArray()
        End Sub

        Public Function GetData() As Byte()
            Return data
        End Function
    End Class
End Namespace

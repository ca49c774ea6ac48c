Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports RalsaVia.Virtualization.ICAif

Namespace Citrix

    ''' <summary>
    ''' Asks the agent in a Citrix session about its windows. A request is a _Packet header and the
    ''' arguments, BinaryFormatter-serialized; it goes through the named pipe of the ICA virtual
    ''' driver, and the answer comes back the same way, its payload being the result object.
    ''' </summary>
    Public Class Client

        ''' <summary>
        ''' Packet types: a WindowInformation for {Point, RecordTree}, a Rectangle for {hwnd, False}.
        ''' </summary>
        Private Const WindowInformationFromPoint As Integer = 1
        Private Const WindowRectangle As Integer = 2

        Private Shared _PipeName As String = "RalsaVia.Virtualization"
        Private Shared _Timeout As Integer = 10000
        Private Shared _LastError As Exception = Nothing
        Private Shared _Pipe As NamedPipe = Nothing
        Private Shared _Lock As New Object

        ''' <summary>
        ''' The pipe that the ICA virtual driver serves in the client.
        ''' </summary>
        Public Shared Property PipeName() As String
            Get
                Return _PipeName
            End Get
            Set(ByVal value As String)
                SyncLock _Lock
                    _PipeName = value
                    Close()
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Error of the last Call that returned Nothing; Nothing after a Call that got an answer.
        ''' </summary>
        Public Shared ReadOnly Property LastError() As Exception
            Get
                Return _LastError
            End Get
        End Property

        ''' <summary>
        ''' True when the virtual driver's pipe can be reached.
        ''' </summary>
        Public Shared ReadOnly Property Supported() As Boolean
            Get
                SyncLock _Lock
                    Return Open() Is Nothing
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' True for the processes of the ICA client that show session windows.
        ''' </summary>
        Public Shared Function IsCitrix(ByVal ProcessName As String) As Boolean
            If String.IsNullOrEmpty(ProcessName) Then Return False
            Select Case Path.GetFileNameWithoutExtension(ProcessName.Trim).ToLower
                Case "wfica32", "cdviewer"
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Sends Args to the agent; returns its result, or Nothing (see LastError).
        ''' </summary>
        Public Shared Function [Call](ByVal Args As Object()) As Object
            SyncLock _Lock
                Try
                    _LastError = Open()
                    If _LastError IsNot Nothing Then Return Nothing

                    Dim f As New BinaryFormatter
                    Dim ms As New MemoryStream
                    f.Serialize(ms, Args)
                    Dim h As New _Packet
                    h.Size = CInt(ms.Length)
                    h.Type = If(TypeOf Args(0) Is Point, WindowInformationFromPoint, WindowRectangle)
                    Dim hb() As Byte = ToBytes(h)
                    _Pipe.Write(hb, 0, hb.Length)
                    _Pipe.Write(ms.ToArray, 0, CInt(ms.Length))

                    Dim a As _Packet = FromBytes(ReadBytes(Marshal.SizeOf(GetType(_Packet))))
                    Dim payload() As Byte = ReadBytes(a.Size)
                    If Not a.Return OrElse payload.Length = 0 Then Return Nothing
                    Return f.Deserialize(New MemoryStream(payload))
                Catch ex As Exception
                    _LastError = ex
                    Close()
                    Return Nothing
                End Try
            End SyncLock
        End Function

        Private Shared Function ToBytes(ByVal p As _Packet) As Byte()
            Dim b(Marshal.SizeOf(GetType(_Packet)) - 1) As Byte
            Dim h As GCHandle = GCHandle.Alloc(b, GCHandleType.Pinned)
            Try
                Marshal.StructureToPtr(p, h.AddrOfPinnedObject, False)
            Finally
                h.Free()
            End Try
            Return b
        End Function

        Private Shared Function FromBytes(ByVal b() As Byte) As _Packet
            Dim h As GCHandle = GCHandle.Alloc(b, GCHandleType.Pinned)
            Try
                Return CType(Marshal.PtrToStructure(h.AddrOfPinnedObject, GetType(_Packet)), _Packet)
            Finally
                h.Free()
            End Try
        End Function

        ''' <summary>
        ''' Opens the pipe if needed; returns the error, or Nothing when it is open.
        ''' </summary>
        Private Shared Function Open() As Exception
            If _Pipe IsNot Nothing AndAlso _Pipe.DataAvailable <> DataAvailableType.RemoteShutdown Then Return Nothing
            Close()
            Dim p As New NamedPipe(_PipeName, NamedPipeServiceType.Client, 65536)
            If p.Status <> 0 Then
                p.Dispose()
                Return New IOException("The ICA virtual driver pipe '" & _PipeName & "' cannot be opened, status " & p.Status)
            End If
            _Pipe = p
            Return Nothing
        End Function

        Private Shared Sub Close()
            If _Pipe IsNot Nothing Then _Pipe.Dispose()
            _Pipe = Nothing
        End Sub

        Private Shared Function ReadBytes(ByVal Count As Integer) As Byte()
            Dim b(Count - 1) As Byte
            Dim n As Integer = 0
            Do While n < Count
                Dim r As Integer = _Pipe.Read(b, n, Count - n, _Timeout)
                If r = 0 Then Throw New IOException("The ICA virtual driver sent no answer (" & _Pipe.DataAvailable.ToString & ")")
                n += r
            Loop
            Return b
        End Function
    End Class
End Namespace

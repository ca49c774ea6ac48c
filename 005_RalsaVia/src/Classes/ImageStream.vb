' Records a series of bitmaps into one file and reads them back. When encoding, ImageStream
' appends each frame as an 80-byte frame header plus PNG data. It writes a full image first and
' then, between full images, difference images in which pixels unchanged since the previous frame
' are painted a mask colour. Close appends a 36-byte stream header with frame count, duration and
' bounds. For reading, Open takes that header from the file end, DecodeFrame walks the frames from
' offset 0, and ImageStreamFrame.ComposeBitmap lays a decoded frame over the previous picture with
' the mask made transparent. ImageStream's methods report failure through return values and the
' Status, ErrorType and LastError properties instead of throwing.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Classes
''' <summary>
''' Holds one stream file and the state of one encode or decode session; Open sets the mode in
''' Status, EncodeFrame and DecodeFrame check it, and Close sets it back to None.
''' </summary>
Public Class ImageStream
    '**********************************************************************************************************************
    Private _FileName As String = ""
    ''' <summary>
    ''' Set by Open, created empty for encoding or parsed from the file for decoding; EncodeFrame
    ''' updates its counters, so it must run after Open(Encoding).
    ''' </summary>
    Private _Header As ImageStreamHeader = Nothing
    Private _Status As eImageStreamStatus = eImageStreamStatus.None
    Private _ErrorType As eImageStreamErrorType = eImageStreamErrorType.None
    Private _LastError As Exception = Nothing
    ''' <summary>
    ''' Previous frame, kept alive as the reference for the next difference image. This class
    ''' disposes it once a newer frame has been written, or on Close, so a frame handed to
    ''' EncodeFrame belongs to the stream from then on.
    ''' </summary>
    Private _LastEncodedFrame As ImageStreamFrame = Nothing
    ''' <summary>
    ''' Difference frames written since the last full frame; -1 means nothing has been written yet
    ''' and forces the next frame to be a full one.
    ''' </summary>
    Private _LastEncodedIFrame As Integer = -1
    ''' <summary>
    ''' Number of difference frames written after each full frame; 0 or a negative value gives only
    ''' full frames, because a counter of 0 is never below it.
    ''' </summary>
    Private _IFrameEvery As Integer = 25
    ''' <summary>
    ''' Byte offset of the next frame for the parameterless DecodeFrame; Open resets it to 0.
    ''' </summary>
    Private _DecodeOffset As Integer = 0
    Private _EncodeFrame As Queue(Of ImageStreamFrame) = New Queue(Of ImageStreamFrame)
    '**********************************************************************************************************************
    Public Sub New()
        Dim tmp_dir As String
        Try
            ' The last folder level of UserAppDataPath is dropped, so all streams go to one
            ' ImageStreams folder beside it, and each instance gets a new GUID file name so
            ' instances do not share a file.
            tmp_dir = IO.Path.Combine(IO.Path.GetDirectoryName(System.Windows.Forms.Application.UserAppDataPath), "ImageStreams")
            If Not IO.Directory.Exists(tmp_dir) Then IO.Directory.CreateDirectory(tmp_dir)
            Me._FileName = IO.Path.Combine(tmp_dir, Guid.NewGuid.ToString & ".tls")
        Catch ex As Exception
            ' The constructor does not throw; a failure here is only recorded, and FileName stays
            ' empty.
            _LastError = ex
            _ErrorType = eImageStreamErrorType.File
            _Status = eImageStreamStatus.Error
        End Try
    End Sub
    Public Sub New(ByVal f As String)
        ' The path is taken as given and is first touched by Open.
        _FileName = f
    End Sub
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal Value As String)
            _FileName = Value
        End Set
    End Property
    Public Property Header() As ImageStreamHeader
        Get
            Return _Header
        End Get
        Set(ByVal Value As ImageStreamHeader)
            _Header = Value
        End Set
    End Property
    Public ReadOnly Property Status() As eImageStreamStatus
        Get
            Return _Status
        End Get
    End Property
    Public ReadOnly Property ErrorType() As eImageStreamErrorType
        Get
            Return _ErrorType
        End Get
    End Property
    Public ReadOnly Property LastError() As Exception
        Get
            Return _LastError
        End Get
    End Property
    Public ReadOnly Property LastEncodedFrame() As ImageStreamFrame
        Get
            Return _LastEncodedFrame
        End Get
    End Property
    Public ReadOnly Property LastEncodedIFrame() As Integer
        Get
            Return _LastEncodedIFrame
        End Get
    End Property
    Public Property IFrameEvery() As Integer
        Get
            Return _IFrameEvery
        End Get
        Set(ByVal Value As Integer)
            _IFrameEvery = Value
        End Set
    End Property
    '**********************************************************************************************************************
    Public Function EncodeFrame(ByVal f As ImageStreamFrame) As Boolean
        ' The Static flag belongs to this instance. A call that arrives while another encode is
        ' running is queued and reports True before it has been written. The caller cannot see a
        ' later failure of that frame except through Status and LastError. The flag and the queue
        ' are only read and changed under the queue's lock, so two threads never encode at once.
        Static m_EncodeInUse As Boolean = False
        SyncLock _EncodeFrame
            If m_EncodeInUse Then
                _EncodeFrame.Enqueue(f)
                Return True
            End If
            m_EncodeInUse = True
        End SyncLock
        Try
            Dim file As FileStream
            ' After any failure Status holds Error, so from then on every encode fails here until
            ' Open is called again.
            If Me.Status <> eImageStreamStatus.OpenForEncoding Then
                _ErrorType = eImageStreamErrorType.File
                Throw New Exception("ImageStream not open for encoding!")
            End If
            ' From this point a failure is reported as an Encoding error; the check above leaves
            ' it as File.
            _ErrorType = eImageStreamErrorType.Encoding
            ' Kept so that its bitmap is freed only after the new frame has been written, because
            ' ToPFrame reads that bitmap.
            Dim last As ImageStreamFrame = _LastEncodedFrame
            Dim data As Byte() = Nothing
            ' With IFrameEvery 25: the first frame sees -1 and is written full with the counter
            ' set to 0; frames 2 to 26 are difference frames and raise the counter to 25; frame 27
            ' sees 25, which is not below 25, so it is full again. Each difference frame is
            ' compared with the frame just before it, not with the last full frame.
            If Me.LastEncodedFrame IsNot Nothing AndAlso _LastEncodedIFrame > -1 AndAlso _LastEncodedIFrame < Me.IFrameEvery Then
                data = f.ToPFrame(Me.LastEncodedFrame)
                _LastEncodedIFrame += 1
            Else
                data = f.ToIFrame()
                _LastEncodedIFrame = 0
            End If
            ' The file is opened in Append mode for each frame, so frames lie back to back in call
            ' order, each beginning with its own total length.
            file = New FileStream(Me.FileName, FileMode.Append, FileAccess.Write)
            Dim pos As Integer = file.Position
            file.Write(data, 0, data.Length)
            file.Close()
            file.Dispose()
            _LastEncodedFrame = f
            Header.TotalFrames += 1
            ' Duration is the time stamp of the newest frame written, not a difference between
            ' first and last.
            Header.Duration = f.TimeStamp
            If last IsNot Nothing Then last.Dispose()
            Return True
        Catch ex As Exception
            _LastError = ex
            _Status = eImageStreamStatus.Error
        Finally
            ' Only one queued frame is taken here. Each nested call drains the next one in its own
            ' Finally block, so the queue empties through recursion. The lock is held meanwhile, so
            ' a frame that another thread hands over waits until the queued frames are written.
            SyncLock _EncodeFrame
                m_EncodeInUse = False
                If _EncodeFrame.Count > 0 Then EncodeFrame(_EncodeFrame.Dequeue)
            End SyncLock
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Offset must point at the start of a frame, because the first four bytes there are read as
    ''' the frame's total length, its 80-byte header included.
    ''' </summary>
    Public Function DecodeFrame(ByVal Offset As Integer) As ImageStreamFrame
        Dim file As FileStream
        Dim ret As ImageStreamFrame
        Try
            If Me.Status <> eImageStreamStatus.OpenForDecoding Then
                _ErrorType = eImageStreamErrorType.File
                Throw New Exception("ImageStream not open for decoding!")
            End If
            _ErrorType = eImageStreamErrorType.Decoding
            file = New FileStream(Me.FileName, FileMode.Open, FileAccess.Read)
            file.Seek(Offset, SeekOrigin.Begin)
            Dim b() As Byte = New Byte(3) {}
            file.Read(b, 0, b.Length)
            ' For a frame with 1000 bytes of PNG data the stored length is 1080.
            Dim length As Integer = BitConverter.ToInt32(b, 0)
            ' Rejects a stored length that would run past the end of the file.
            If length > file.Length - Offset Then
                file.Close()
                Throw New InvalidDataException("Frame length exceeds the stream size")
            End If
            b = New Byte(length - 1) {}
            ' Reads again from the frame start so the buffer also holds the length field, which
            ' FromFrame expects at offset 0.
            file.Seek(Offset, SeekOrigin.Begin)
            file.Read(b, 0, b.Length)
            file.Close()
            ' Fewer than 80 bytes give Nothing without an error. At the trailing stream header the
            ' stored length is 36, and past the end of the file nothing is read, so sequential
            ' reading ends there.
            ret = ImageStreamFrame.FromFrame(b)
        Catch ex As Exception
            _LastError = ex
            ' Any failure also sets Status to Error, so later decodes fail until Open runs again.
            _Status = eImageStreamStatus.Error
            Return Nothing
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Reads frames in file order. The offset grows by 80 plus the payload length, which equals the
    ''' stored total length. When Nothing comes back the offset stays put, so every later call
    ''' returns Nothing too.
    ''' </summary>
    Public Function DecodeFrame() As ImageStreamFrame
        Dim f As ImageStreamFrame = Me.DecodeFrame(_DecodeOffset)
        If f IsNot Nothing Then
            _DecodeOffset += ImageStreamFrame.HeaderSize + f.Data.Length
        End If
        Return f
    End Function
    ''' <summary>
    ''' Encoding mode deletes any existing file at FileName. Any other mode reads the header from
    ''' the file's last 36 bytes, so decoding works only on a stream that was closed after encoding.
    ''' </summary>
    Public Function Open(ByVal mode As eImageStreamOpenType) As Boolean
        Dim fs As FileStream
        Try
            If mode = eImageStreamOpenType.Encoding Then
                If File.Exists(Me.FileName) Then File.Delete(Me.FileName)
                If Not CreateHeader() Then Throw New Exception("Could not create header")
                ' Leaves an empty file at FileName, so a stream with no frames holds only the
                ' header after Close.
                If Not File.Exists(Me.FileName) Then
                    fs = New FileStream(Me.FileName, FileMode.Create, FileAccess.ReadWrite)
                    fs.Close()
                End If
                _Status = eImageStreamStatus.OpenForEncoding
                Return True
            Else
                ' If ReadHeader failed, LastError ends up holding the exception thrown here rather
                ' than its own, and ErrorType ends up as File.
                If Not ReadHeader() Then Throw New Exception("Could not read header")
                _Status = eImageStreamStatus.OpenForDecoding
                ' The first frame is at offset 0, because the stream header sits at the end.
                _DecodeOffset = 0
                Return True
            End If
        Catch ex As Exception
            _LastError = ex
            _ErrorType = eImageStreamErrorType.File
            _Status = eImageStreamStatus.Error
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only an encoding session needs finishing. In any other state, Error included, Close just
    ''' sets Status to None.
    ''' </summary>
    Public Function Close() As Boolean
        Try
            If _Status = eImageStreamStatus.OpenForEncoding Then
                ' The header goes after the last frame. Status then becomes None or Error, so
                ' EncodeFrame cannot add frames behind it.
                Dim written As Boolean = WriteHeader()
                If Me.LastEncodedFrame IsNot Nothing Then Me.LastEncodedFrame.Dispose()
                _LastEncodedFrame = Nothing
                _LastEncodedIFrame = -1
                ' A failed header write keeps the error status that WriteHeader set.
                If Not written Then Return False
            End If
            _Status = eImageStreamStatus.None
            Return True
        Catch ex As Exception
            _LastError = ex
            _ErrorType = eImageStreamErrorType.File
            _Status = eImageStreamStatus.Error
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Seeks 36 bytes back from the end; a file shorter than that makes Seek throw, which is
    ''' reported as a Decoding error.
    ''' </summary>
    Private Function ReadHeader() As Boolean
        Dim file As FileStream
        Try
            file = New FileStream(Me.FileName, FileMode.Open, FileAccess.Read)
            file.Seek(-ImageStreamHeader.HeaderSize, SeekOrigin.End)
            Dim b() As Byte = New Byte(ImageStreamHeader.HeaderSize - 1) {}
            file.Read(b, 0, b.Length)
            file.Close()
            file.Dispose()
            _Header = ImageStreamHeader.FromHeader(b)
            If _Header IsNot Nothing Then Return True
        Catch ex As Exception
            _LastError = ex
            _ErrorType = eImageStreamErrorType.Decoding
            _Status = eImageStreamStatus.Error
        End Try
        Return False
    End Function
    Private Function CreateHeader() As Boolean
        ' Counts start at zero and Bounds is empty, so the header takes the primary screen's
        ' bounds when it is first read.
        _Header = New ImageStreamHeader
        Return True
    End Function
    Private Function WriteHeader() As Boolean
        Dim file As FileStream
        Try
            ' The header is appended in the same way as frames, and ReadHeader finds it by its
            ' fixed size from the file end.
            Dim b() As Byte = _Header.ToHeader()
            file = New FileStream(Me.FileName, FileMode.Append, FileAccess.Write)
            file.Write(b, 0, b.Length)
            file.Close()
            file.Dispose()
            Return True
        Catch ex As Exception
            _LastError = ex
            _ErrorType = eImageStreamErrorType.Encoding
            _Status = eImageStreamStatus.Error
        End Try
        Return False
    End Function
End Class
''' <summary>
''' Stream-wide values stored in a fixed 36-byte block at the end of the stream file.
''' </summary>
Public Class ImageStreamHeader
    '**********************************************************************************************************************
    Private _Duration As Int64 = 0
    Private _TotalFrames As Int64 = 0
    Private _Bounds As Rectangle = New Rectangle
    '**********************************************************************************************************************
    Public Property Duration() As Int64
        Get
            Return _Duration
        End Get
        Set(ByVal Value As Int64)
            _Duration = Value
        End Set
    End Property
    Public Property TotalFrames() As Int64
        Get
            Return _TotalFrames
        End Get
        Set(ByVal Value As Int64)
            _TotalFrames = Value
        End Set
    End Property
    Public Property Bounds() As Rectangle
        Get
            ' An all-zero rectangle counts as unset. ToHeader then writes the primary screen's
            ' bounds, and a stored all-zero rectangle reads back as those bounds.
            If _Bounds = New Rectangle Then
                _Bounds = Screen.PrimaryScreen.Bounds
            End If
            Return _Bounds
        End Get
        Set(ByVal Value As Rectangle)
            _Bounds = Value
        End Set
    End Property
    Public Shared ReadOnly Property HeaderSize() As Integer
        Get
            ' 4 bytes of length, 8 of duration, 8 of frame count and 4 each for X, Y, Width and
            ' Height.
            Return 36
        End Get
    End Property
    '**********************************************************************************************************************
    Public Function ToHeader() As Byte()
        ' Fields are written with BitConverter, so in the machine's byte order, at the fixed
        ' offsets marked below.
        Dim ret As Byte()
        Dim b() As Byte
        b = New Byte(HeaderSize - 1) {}
        ' The first field is the block's own size, 36; FromHeader does not check it.
        ret = BitConverter.GetBytes(b.Length)
        Array.Copy(ret, 0, b, 0, ret.Length)
        'LENGTH
        ret = BitConverter.GetBytes(Me.Duration)
        Array.Copy(ret, 0, b, 4, ret.Length)
        'DURATION
        ret = BitConverter.GetBytes(Me.TotalFrames)
        Array.Copy(ret, 0, b, 12, ret.Length)
        'TOTALFRAMES
        ret = BitConverter.GetBytes(Me.Bounds.X)
        Array.Copy(ret, 0, b, 20, ret.Length)
        'BOUNDS.X
        ret = BitConverter.GetBytes(Me.Bounds.Y)
        Array.Copy(ret, 0, b, 24, ret.Length)
        'BOUNDS.Y
        ret = BitConverter.GetBytes(Me.Bounds.Width)
        Array.Copy(ret, 0, b, 28, ret.Length)
        'BOUNDS.Width
        ret = BitConverter.GetBytes(Me.Bounds.Height)
        Array.Copy(ret, 0, b, 32, ret.Length)
        'BOUNDS.Height
        Return b
    End Function
    Public Shared Function FromHeader(ByVal b() As Byte) As ImageStreamHeader
        ' Only a buffer of exactly 36 bytes is parsed; anything else gives Nothing.
        If b IsNot Nothing AndAlso b.Length = ImageStreamHeader.HeaderSize Then
            Dim ret As New ImageStreamHeader
            ret.Duration = BitConverter.ToInt64(b, 4)
            ret.TotalFrames = BitConverter.ToInt64(b, 12)
            ret.Bounds = New Rectangle(BitConverter.ToInt32(b, 20), BitConverter.ToInt32(b, 24), BitConverter.ToInt32(b, 28), BitConverter.ToInt32(b, 32))
            Return ret
        End If
        Return Nothing
    End Function
End Class
''' <summary>
''' One image with its time stamp, rectangle and cursor position. It serializes to the 80-byte frame
''' layout plus PNG data and owns its bitmap, which Dispose frees.
''' </summary>
Public Class ImageStreamFrame
    Implements IDisposable
    '*************************************************************************************************************
    Private _Reference As Integer = 0
    Private _TimeStamp As Int64 = 0
    ''' <summary>
    ''' Each new frame gets a fresh GUID; FromFrame replaces it with the stored one.
    ''' </summary>
    Private _ID As Guid = Guid.NewGuid
    Private _Type As eImageStreamFrameType = eImageStreamFrameType.IFrame
    Private _Bitmap As Bitmap = Nothing
    Private _Rectangle As Rectangle = New Rectangle
    Private _Cursor As Point = New Point
    ''' <summary>
    ''' Payload bytes, filled only by FromFrame; frames built for encoding keep it Nothing, and
    ''' ComposeBitmap decodes it.
    ''' </summary>
    Private _Data As Byte() = Nothing
    '*************************************************************************************************************
    Public Sub New()
    End Sub
    Public Sub New(ByVal b As Bitmap, ByVal ref As Integer, ByVal time As Int64, ByVal Rectangle As Rectangle, ByVal Cursor As Point)
        Me.Bitmap = b
        Me.Reference = ref
        Me.TimeStamp = time
        Me.Rectangle = Rectangle
        Me.Cursor = Cursor
    End Sub
    Public Property Reference() As Integer
        Get
            Return _Reference
        End Get
        Set(ByVal Value As Integer)
            _Reference = Value
        End Set
    End Property
    Public Property TimeStamp() As Int64
        Get
            Return _TimeStamp
        End Get
        Set(ByVal Value As Int64)
            _TimeStamp = Value
        End Set
    End Property
    Public Property ID() As Guid
        Get
            Return _ID
        End Get
        Set(ByVal Value As Guid)
            _ID = Value
        End Set
    End Property
    Public Property Type() As eImageStreamFrameType
        Get
            Return _Type
        End Get
        Set(ByVal Value As eImageStreamFrameType)
            _Type = Value
        End Set
    End Property
    Public Property Bitmap() As Bitmap
        Get
            Return _Bitmap
        End Get
        Set(ByVal Value As Bitmap)
            _Bitmap = Value
        End Set
    End Property
    Public Property Rectangle() As Rectangle
        Get
            Return _Rectangle
        End Get
        Set(ByVal Value As Rectangle)
            _Rectangle = Value
        End Set
    End Property
    Public Property Cursor() As Point
        Get
            Return _Cursor
        End Get
        Set(ByVal Value As Point)
            _Cursor = Value
        End Set
    End Property
    Public ReadOnly Property Data() As Byte()
        Get
            Return _Data
        End Get
    End Property
    Public Shared ReadOnly Property HeaderSize() As Integer
        Get
            ' 4 length + 8 time stamp + 4 reference + 36 ID characters + 4 type + 16 rectangle + 8
            ' cursor = 80.
            Return 80
        End Get
    End Property
    Public Shared ReadOnly Property Mask() As Color
        Get
            ' Opaque magenta marks pixels left unchanged in a difference image; ComposeBitmap
            ' turns this colour transparent.
            Return Color.FromArgb(255, 255, 0, 255)
        End Get
    End Property
    Private disposedValue As Boolean = False
    '*************************************************************************************************************
    Private Shared Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        ' Returns Nothing when no installed encoder has the MIME type.
        Dim j As Integer
        Dim encoders() As ImageCodecInfo
        encoders = ImageCodecInfo.GetImageEncoders()
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then Return encoders(j)
        Next j
        Return Nothing
    End Function
    Public Shared Overloads Function EncodeBitmap(ByVal b As Bitmap) As Byte()
        Dim ret As Byte() = Nothing
        ' Saves as PNG into memory and returns the bytes; a Nothing bitmap gives Nothing.
        If b IsNot Nothing Then
            Dim Str As New MemoryStream
            Dim myImageCodecInfo As ImageCodecInfo
            Dim myEncoderParameter As EncoderParameter
            Dim myEncoderParameters As EncoderParameters
            myImageCodecInfo = GetEncoderInfo("image/png")
            myEncoderParameter = New EncoderParameter(Encoder.Quality, 25&)
            myEncoderParameters = New EncoderParameters(1)
            myEncoderParameters.Param(0) = myEncoderParameter
            b.Save(Str, myImageCodecInfo, myEncoderParameters)
            Str.Seek(0, SeekOrigin.Begin)
            ret = New Byte(CInt(Str.Length) - 1) {}
            Str.Read(ret, 0, ret.Length)
            Str.Dispose()
        End If
        Return ret
    End Function
    Public Shared Overloads Function EncodeBitmap(ByVal b As Bitmap, ByVal ref As Bitmap) As Byte()
        ' Without a reference the full image is encoded. With one, a copy of b is made in which
        ' every pixel whose blue, green and red equal ref's pixel at the same place becomes Mask,
        ' while the other pixels keep b's colour; alpha is not compared.
        If ref Is Nothing Then
            If b IsNot Nothing Then Return EncodeBitmap(b)
        Else
            If b IsNot Nothing Then
                ' The copy is edited, so b keeps its own pixels.
                Dim d As Bitmap = New Bitmap(b, b.Width, b.Height)
                Dim bmd1 As BitmapData = d.LockBits(New Rectangle(0, 0, d.Width, d.Height), ImageLockMode.ReadWrite, d.PixelFormat)
                ' The byte count covers whole rows including stride padding, so the buffer mirrors
                ' the locked memory.
                Dim bytes1 As Integer = Math.Abs(bmd1.Stride) * bmd1.Height
                Dim bts1(bytes1 - 1) As Byte
                Marshal.Copy(bmd1.Scan0, bts1, 0, bytes1)
                Dim bmd2 As BitmapData = b.LockBits(New Rectangle(0, 0, b.Width, b.Height), ImageLockMode.ReadWrite, b.PixelFormat)
                Dim bytes2 As Integer = Math.Abs(bmd2.Stride) * bmd2.Height
                Dim bts2(bytes2 - 1) As Byte
                Marshal.Copy(bmd2.Scan0, bts2, 0, bytes2)
                Dim bmd3 As BitmapData = ref.LockBits(New Rectangle(0, 0, ref.Width, ref.Height), ImageLockMode.ReadWrite, ref.PixelFormat)
                Dim bytes3 As Integer = Math.Abs(bmd3.Stride) * bmd3.Height
                Dim bts3(bytes3 - 1) As Byte
                Marshal.Copy(bmd3.Scan0, bts3, 0, bytes3)
                ' Only the area both images share is compared; pixels of b outside ref keep their
                ' colour.
                Dim height As Integer = Math.Min(ref.Height, bmd2.Height)
                Dim width As Integer = Math.Min(ref.Width, bmd2.Width)
                Dim m As Color = Mask
                For r As Integer = 0 To height - 1
                    For c As Integer = 0 To width - 1
                        ' Offsets take 4 bytes per pixel in blue, green, red, alpha order for all
                        ' three bitmaps, so 32-bit pixel formats are assumed.
                        Dim lpos2 As Integer = r * bmd2.Stride + c * 4
                        Dim b2 As Integer = bts2(lpos2)
                        Dim g2 As Integer = bts2(lpos2 + 1)
                        Dim r2 As Integer = bts2(lpos2 + 2)
                        Dim a2 As Integer = bts2(lpos2 + 3)
                        Dim pos3 As Integer = r * bmd3.Stride + c * 4
                        Dim b3 As Integer = bts3(pos3)
                        Dim g3 As Integer = bts3(pos3 + 1)
                        Dim r3 As Integer = bts3(pos3 + 2)
                        Dim a3 As Integer = bts3(pos3 + 3)
                        Dim posd1 As Integer = r * bmd1.Stride + c * 4
                        ' Example: b pixel (B 10, G 20, R 30, A 255) against ref (10, 20, 30, 0)
                        ' is masked; against (10, 20, 31, 255) it is kept.
                        If b2 = b3 AndAlso g2 = g3 AndAlso r2 = r3 Then
                            bts1(posd1) = m.B
                            bts1(posd1 + 1) = m.G
                            bts1(posd1 + 2) = m.R
                            bts1(posd1 + 3) = m.A
                        End If
                    Next c
                Next r
                ' The edited bytes are copied back before UnlockBits, which commits them to the
                ' copy.
                Marshal.Copy(bts1, 0, bmd1.Scan0, bts1.Length)
                d.UnlockBits(bmd1)
                b.UnlockBits(bmd2)
                ref.UnlockBits(bmd3)
                ' The masked copy goes through the same PNG encoding as a full frame.
                Dim ret As Byte() = EncodeBitmap(d)
                d.Dispose()
                Return ret
            End If
        End If
        Return Nothing
    End Function
    Public Shared Function DecodeBitmap(ByVal data() As Byte) As Bitmap
        Try
            ' The image is redrawn into a new Bitmap so the MemoryStream can be disposed, since
            ' GDI+ needs the source stream for as long as a Bitmap built from it lives. Any
            ' failure, Nothing data included, gives Nothing.
            Dim Str As New MemoryStream
            Str.Write(data, 0, data.Length)
            Str.Seek(0, SeekOrigin.Begin)
            Dim img As New Bitmap(Str)
            Dim newimg As New Bitmap(img, img.Width, img.Height)
            img.Dispose()
            Str.Dispose()
            Return newimg
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Public Function ComposeBitmap(ByVal LastFrame As Bitmap) As Boolean
        Try
            Dim decoded As Bitmap = ImageStreamFrame.DecodeBitmap(Me.Data)
            ' With a previous picture, it is drawn first and the decoded image over it with Mask
            ' mapped to fully transparent, so masked pixels show the previous picture. Without
            ' one, the decoded image is used as is, which suits full frames. False means decoding
            ' failed.
            If LastFrame IsNot Nothing AndAlso decoded IsNot Nothing Then
                ' The result takes the decoded image's size; LastFrame is drawn at its own size
                ' from the top-left corner.
                Dim composed As New Bitmap(decoded.Width, decoded.Height)
                Dim g As Graphics = Graphics.FromImage(composed)
                g.DrawImage(LastFrame, New Rectangle(0, 0, LastFrame.Width, LastFrame.Height))
                Dim ia As New ImageAttributes
                Dim cm As New ColorMap
                cm.OldColor = ImageStreamFrame.Mask
                cm.NewColor = Color.FromArgb(0, 0, 0, 0)
                ia.SetRemapTable(New ColorMap() {cm})
                g.DrawImage(decoded, New Rectangle(0, 0, composed.Width, composed.Height), 0, 0, decoded.Width, decoded.Height, GraphicsUnit.Pixel, ia)
                decoded.Dispose()
                Me.Bitmap = composed
            Else
                Me.Bitmap = decoded
            End If
            Return (Me.Bitmap IsNot Nothing)
        Catch ex As Exception
        End Try
        Return False
    End Function
    Public Function ToFrame(ByVal data As Byte(), ByVal type As eImageStreamFrameType) As Byte()
        Dim ret As Byte()
        Dim b() As Byte
        ' Total size is payload plus 80: 1000 bytes of PNG give 1080, written at offset 0. A
        ' Nothing payload, as EncodeBitmap gives for a frame without a bitmap, throws here.
        b = New Byte(data.Length + HeaderSize - 1) {}
        ret = BitConverter.GetBytes(b.Length)
        Array.Copy(ret, 0, b, 0, ret.Length)
        'LENGTH
        ret = BitConverter.GetBytes(Me.TimeStamp)
        Array.Copy(ret, 0, b, 4, ret.Length)
        'TIMESTAMP
        ret = BitConverter.GetBytes(Me.Reference)
        Array.Copy(ret, 0, b, 12, ret.Length)
        'REFERENCE
        ret = System.Text.Encoding.ASCII.GetBytes(Me.ID.ToString)
        Array.Copy(ret, 0, b, 16, ret.Length)
        'ID
        ret = BitConverter.GetBytes(CInt(type))
        Array.Copy(ret, 0, b, 52, ret.Length)
        'TYPE
        ret = BitConverter.GetBytes(Me.Rectangle.X)
        Array.Copy(ret, 0, b, 56, ret.Length)
        'Rectangle.X
        ret = BitConverter.GetBytes(Me.Rectangle.Y)
        Array.Copy(ret, 0, b, 60, ret.Length)
        'Rectangle.Y
        ret = BitConverter.GetBytes(Me.Rectangle.Width)
        Array.Copy(ret, 0, b, 64, ret.Length)
        'Rectangle.Width
        ret = BitConverter.GetBytes(Me.Rectangle.Height)
        Array.Copy(ret, 0, b, 68, ret.Length)
        'Rectangle.Height
        ret = BitConverter.GetBytes(Me.Cursor.X)
        Array.Copy(ret, 0, b, 72, ret.Length)
        'Point.X
        ret = BitConverter.GetBytes(Me.Cursor.Y)
        Array.Copy(ret, 0, b, 76, ret.Length)
        'Point.Y
        Array.Copy(data, 0, b, HeaderSize, data.Length)
        data = New Byte(0) {}
        Return b
    End Function
    Public Shared Function FromFrame(ByVal data() As Byte) As ImageStreamFrame
        Dim ret As ImageStreamFrame = Nothing
        ' Fewer than 80 bytes give Nothing. Malformed ID text, or a stored length below 80 or
        ' beyond the buffer, throws. Bytes past the stored length are ignored, and Bitmap stays
        ' Nothing until ComposeBitmap runs.
        If data.Length >= HeaderSize Then
            ret = New ImageStreamFrame
            Dim x, y, width, height As Integer
            Dim total As Integer
            Dim sid As String
            total = BitConverter.ToInt32(data, 0)
            ret.TimeStamp = BitConverter.ToInt64(data, 4)
            ret.Reference = BitConverter.ToInt32(data, 12)
            sid = System.Text.Encoding.ASCII.GetString(data, 16, 36)
            ret.ID = New Guid(sid)
            ret.Type = CType(BitConverter.ToInt32(data, 52), eImageStreamFrameType)
            x = BitConverter.ToInt32(data, 56)
            y = BitConverter.ToInt32(data, 60)
            width = BitConverter.ToInt32(data, 64)
            height = BitConverter.ToInt32(data, 68)
            ret.Rectangle = New Rectangle(x, y, width, height)
            x = BitConverter.ToInt32(data, 72)
            y = BitConverter.ToInt32(data, 76)
            ret.Cursor = New Point(x, y)
            If total < HeaderSize OrElse total > data.Length Then
                Throw New InvalidDataException("Frame length does not match the frame data")
            End If
            ' Payload length is the stored total minus 80, so a total of exactly 80 gives an empty
            ' payload.
            ReDim ret._Data(total - HeaderSize - 1)
            Array.Copy(data, HeaderSize, ret._Data, 0, ret._Data.Length)
        End If
        Return ret
    End Function
    Public Function ToIFrame() As Byte()
        Dim data As Byte() = ImageStreamFrame.EncodeBitmap(Me.Bitmap)
        Return Me.ToFrame(data, eImageStreamFrameType.IFrame)
    End Function
    Public Function ToPFrame(ByVal LastFrame As ImageStreamFrame) As Byte()
        ' LastFrame's bitmap must still be undisposed here. If it is Nothing, the full image is
        ' written but still marked as a PFrame.
        Dim data As Byte() = ImageStreamFrame.EncodeBitmap(Me.Bitmap, LastFrame.Bitmap)
        Return Me.ToFrame(data, eImageStreamFrameType.PFrame)
    End Function
    '*******************************************************************************************
    ' DISPOSAL FUNCTION
    '*******************************************************************************************
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Frees the bitmap on the first call only; later calls change nothing.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    If Me.Bitmap IsNot Nothing Then Me.Bitmap.Dispose()
                    Me.Bitmap = Nothing
                Catch ex As Exception
                End Try
            End If
        End If
        Me.disposedValue = True
    End Sub
#Region " IDisposable Support "
    Overloads Public Sub Dispose() Implements IDisposable.Dispose
        ' Releases the bitmap now and tells the runtime that no finalization is needed for this
        ' frame.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace

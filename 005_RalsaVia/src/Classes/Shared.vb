Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Drawing.Drawing2D
Imports System.Security.Cryptography

Namespace Classes
    ''' <summary>
    ''' Helpers the parts share: downloads and files, serialization, painting of layered windows
    ''' and callouts, accessible roles, the user name, and the data encryption that the
    ''' licensing part uses too.
    ''' </summary>
    Public Class [Shared]

        Private Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

#Region "Properties"
        ' Loaded by EncryptData/DecryptData on first use, so that only they fail without it.
        Private Shared _Key As Byte() = Nothing
        Private Shared _IV As Byte() = Nothing
        Private Shared Sub LoadKey()
            If _Key Is Nothing Then _Key = Encoding.UTF8.GetBytes(L("Gk_S]kl0jhZgbcdlYARTPQ97<g^=", 530890906))
            If _IV Is Nothing Then _IV = Encoding.UTF8.GetBytes(L("FGJ(ONL3kL87>=A82FGBMRR", 57066054))
        End Sub

        ''' <summary>Text that downloads and loads add to as they go.</summary>
        Public Shared Property ErrorInfo As String = ""

        Public Shared ReadOnly Property WebServiceURL() As String
            Get
                ' The setting WebServiceURL of the program's .config (appSettings) points it elsewhere.
                Return If(System.Configuration.ConfigurationManager.AppSettings("WebServiceURL"), "http://updates.vendor.example/support/webUpdate/TP_WS_GarlaZo.asmx")
            End Get
        End Property

        Public Shared ReadOnly Property WindowsUsername() As String
            Get
                Try
                    Dim name As String = ""
                    Dim lenght As Integer = 0
                    GetUserName("", lenght)
                    name = New String(" "c, lenght)
                    GetUserName(name, lenght)
                    Return name.Trim.Substring(0, name.Trim.Length - 1)
                Catch
                    If Debugger.IsAttached Then
                        Debugger.Break()
                    End If
                    Return ""
                End Try
            End Get
        End Property
#End Region

#Region "Files and downloads"
        ''' <summary>
        ''' The text of a file or an http/ftp URL. With a Terminator, reading stops at the end of
        ''' its first occurrence, and the text up to there is returned.
        ''' </summary>
        Public Shared Function DownloadString(ByVal Filename As String, Optional ByVal Terminator As String = "") As String
            Dim u As Uri = Nothing
            Dim s As Stream
            If Uri.TryCreate(Filename, UriKind.Absolute, u) AndAlso u.Scheme <> Uri.UriSchemeFile Then
                Dim req As WebRequest = WebRequest.Create(u)
                req.Credentials = CredentialCache.DefaultCredentials
                s = req.GetResponse.GetResponseStream
            Else
                s = File.OpenRead(If(u IsNot Nothing, u.LocalPath, Filename))
            End If
            Using r As New StreamReader(s, Encoding.UTF8)
                If Terminator = "" Then Return r.ReadToEnd
                Dim sb As New StringBuilder
                Dim buf(4095) As Char
                Do
                    Dim n As Integer = r.Read(buf, 0, buf.Length)
                    If n <= 0 Then Exit Do
                    Dim from As Integer = Math.Max(0, sb.Length - Terminator.Length)
                    sb.Append(buf, 0, n)
                    Dim i As Integer = sb.ToString(from, sb.Length - from).IndexOf(Terminator, StringComparison.Ordinal)
                    If i <> -1 Then
                        sb.Length = from + i + Terminator.Length
                        Exit Do
                    End If
                Loop
                Return sb.ToString
            End Using
        End Function

        Public Shared Function LoadXmlDocument(ByVal Filename As String) As XmlDocument
            Dim d As New XmlDocument
            d.XmlResolver = Nothing
            d.LoadXml(DownloadString(Filename))
            Return d
        End Function

        Public Shared Sub SaveString(ByVal Filename As String, ByVal Data As String)
            File.WriteAllText(Filename, Data)
        End Sub
#End Region

#Region "Serialization"
        ''' <summary>Any serializable value as XML text (XMLDeserialize reads it back).</summary>
        Public Shared Function XMLSerialize(ByVal Value As Object) As String
            Return New XMLSerializer(Of Object)(Value).ToXML
        End Function

        Public Shared Function XMLDeserialize(ByVal XML As String) As Object
            Return XMLSerializer(Of Object).FromXML(XML)
        End Function
#End Region

#Region "Painting"
        ''' <summary>
        ''' Gives the window its whole look from Image, placed at Location, with Alpha (0-255)
        ''' as its opacity.
        ''' </summary>
        Public Shared Sub iPaint(ByVal Image As Image, ByVal hwnd As Integer, ByVal Location As Point, ByVal Alpha As Integer)
            Dim c As Control = Control.FromHandle(New IntPtr(hwnd))
            If c Is Nothing OrElse Image Is Nothing Then Return
            c.BackgroundImageLayout = ImageLayout.None
            ' A copy, as a layered-window update copies the pixels: callers dispose the image after.
            c.BackgroundImage = New Bitmap(Image)
            c.Bounds = New Rectangle(Location, Image.Size)
            If TypeOf c Is Form Then CType(c, Form).Opacity = Math.Max(0, Math.Min(255, Alpha)) / 255
            c.Invalidate()
        End Sub

        ''' <summary>Draws the control with its child controls onto g, at g's origin.</summary>
        Public Shared Sub PaintControl(ByVal g As Graphics, ByVal c As Control)
            If c.Width > 0 AndAlso c.Height > 0 Then
                Using b As New Bitmap(c.Width, c.Height)
                    c.DrawToBitmap(b, New Rectangle(0, 0, c.Width, c.Height))
                    g.DrawImage(b, 0, 0)
                End Using
            End If
            For i As Integer = c.Controls.Count - 1 To 0 Step -1
                Dim child As Control = c.Controls(i)
                If Not child.Visible Then Continue For
                Dim state As GraphicsState = g.Save
                g.TranslateTransform(child.Left, child.Top)
                PaintControl(g, child)
                g.Restore(state)
            Next
        End Sub

        Public Shared Function GetRTFBitmap(ByVal r As RichTextBox) As Bitmap
            If r Is Nothing OrElse r.Width <= 0 OrElse r.Height <= 0 Then Return Nothing
            Dim b As New Bitmap(r.Width, r.Height)
            PaintControl(Graphics.FromImage(b), r)
            Return b
        End Function

        ''' <summary>
        ''' A rounded rectangle in Bounds with corner Radius and a pointer of PointerSize:
        ''' Position 0/1/2 on top at the left/centre/right, 3/4/5 at the bottom, -1 none.
        ''' </summary>
        Public Shared Function GetCallout(ByVal Bounds As Rectangle, ByVal Position As Integer, ByVal Radius As Integer, ByVal PointerSize As Integer) As GraphicsPath
            Dim body As Rectangle = Bounds
            If Position >= 0 AndAlso Position <= 2 Then
                body.Y += PointerSize : body.Height -= PointerSize
            ElseIf Position >= 3 AndAlso Position <= 5 Then
                body.Height -= PointerSize
            End If
            Dim d As Integer = Math.Max(1, Math.Min(Radius * 2, Math.Min(body.Width, body.Height)))
            Dim px As Integer
            Select Case Position Mod 3
                Case 0 : px = body.Left + d \ 2 + PointerSize
                Case 1 : px = body.Left + body.Width \ 2
                Case Else : px = body.Right - d \ 2 - PointerSize
            End Select
            Dim p As New GraphicsPath
            p.AddArc(body.Left, body.Top, d, d, 180, 90)
            If Position >= 0 AndAlso Position <= 2 Then
                p.AddLine(px - PointerSize, body.Top, px, Bounds.Top)
                p.AddLine(px, Bounds.Top, px + PointerSize, body.Top)
            End If
            p.AddArc(body.Right - d, body.Top, d, d, 270, 90)
            p.AddArc(body.Right - d, body.Bottom - d, d, d, 0, 90)
            If Position >= 3 AndAlso Position <= 5 Then
                p.AddLine(px + PointerSize, body.Bottom, px, Bounds.Bottom)
                p.AddLine(px, Bounds.Bottom, px - PointerSize, body.Bottom)
            End If
            p.AddArc(body.Left, body.Bottom - d, d, d, 90, 90)
            p.CloseFigure()
            Return p
        End Function
#End Region

#Region "Other"
        ''' <summary>"1st", "2nd", "3rd", "4th" … "11th", "21st" …</summary>
        Public Shared Function GetDateSuffix(ByVal Number As Integer) As String
            Dim s As String = "th"
            If (Number Mod 100) \ 10 <> 1 Then
                Select Case Number Mod 10
                    Case 1 : s = "st"
                    Case 2 : s = "nd"
                    Case 3 : s = "rd"
                End Select
            End If
            Return Number.ToString & s
        End Function

        ''' <summary>The name of an accessible role; an unknown role throws.</summary>
        Public Shared Function AccessibleRoles(ByVal Role As Integer) As String
            If Not [Enum].IsDefined(GetType(AccessibleRole), Role) Then Throw New ArgumentOutOfRangeException("Role", Role, "Unknown accessible role")
            Return CType(Role, AccessibleRole).ToString
        End Function

        Public Shared Function SetHiLoWord(ByVal HiWord As Integer, ByVal LoWord As Integer) As Integer
            Return (HiWord << 16) Or (LoWord And &HFFFF)
        End Function
#End Region

#Region "Encryption"
        Public Shared Function EncryptData(ByVal Data As String) As Byte()
            LoadKey()
            Dim stream As New IO.MemoryStream
            Dim alg As New RijndaelManaged
            alg.Padding = PaddingMode.PKCS7
            Dim cryptStream As New CryptoStream(stream, alg.CreateEncryptor(_Key, _IV), CryptoStreamMode.Write)
            Dim aBytes As Byte() = Encoding.UTF8.GetBytes(Data)
            cryptStream.Write(aBytes, 0, aBytes.Length)
            cryptStream.FlushFinalBlock()
            Return stream.ToArray
        End Function

        Public Shared Function DecryptData(ByVal Data As Byte()) As String
            LoadKey()
            Dim stream As New IO.MemoryStream
            Dim alg As New RijndaelManaged
            alg.Padding = PaddingMode.PKCS7
            Dim cryptStream As New CryptoStream(stream, alg.CreateDecryptor(_Key, _IV), CryptoStreamMode.Write)
            cryptStream.Write(Data, 0, Data.Length)
            cryptStream.FlushFinalBlock()
            Return Encoding.UTF8.GetString(stream.ToArray)
        End Function

        Private Shared Function L(ByVal s As String, ByVal j As Int32) As String
            Dim sngl As Char() = Nothing
            Dim ad As UInt16 = BitConverter.ToUInt16(BitConverter.GetBytes(j), 0)

            If ad <= UInt32.MaxValue Then
                ReDim sngl(CInt(s.Length / 4) - 1)

                Dim count As Integer = 0
                For x As Integer = 0 To CInt(s.Length / 4) - 1
                    count += 1
                    Dim b1 As Integer = Asc(s.Substring(4 * x, 1)) - 97
                    Dim b2 As Integer = (Asc(s.Substring(4 * x + 1, 1)) - 97) << 4
                    Dim b3 As Integer = (Asc(s.Substring(4 * x + 2, 1)) - 97) << 8
                    Dim b4 As Integer = (Asc(s.Substring(4 * x + 3, 1)) - 97) << 12
                    Dim ck As UInt16 = CType(b1 + b2 + b3 + b4, UInt16)

                    Do
                        ck = CType(ck - ad, UInt16)
                        sngl(x) = Chr(ck)
                        ad = BitConverter.ToUInt16(BitConverter.GetBytes(ad + 1789), 0)
                    Loop While CUInt(ad) + CUInt(ad) > UInt32.MaxValue
                Next
            End If

            Return New String(sngl)
        End Function
#End Region

    End Class
End Namespace

' Keeps named window bounds in a dictionary and converts them to and from XML so window positions
' can be stored and restored. Parse reads the first WindowManager element of a document into this
' instance, and FromXML builds a new instance from such an element. ToXML writes the Window, Name,
' x, y, w, h shape that both read. Reading through the indexer moves the stored rectangle onto a
' screen with BringOnScreen and saves the adjusted value back.
Imports System.IO
Imports System.Xml
Imports System.XML.XPath
Imports System.Drawing
Imports System.Windows.Forms

Namespace Classes
Public Class WindowManager

    ''' <summary>
    ''' Keys compare case-sensitively, so "Main" and "main" are separate windows.
    ''' </summary>
    Private _Windows As New Dictionary(Of String, Rectangle)

    Public Sub New()

    End Sub

    Default Public ReadOnly Property Window(ByVal Name As String) As Rectangle
        Get
            If _Windows.ContainsKey(Name) Then
                _Windows(Name) = BringOnScreen(_Windows(Name))
                Return _Windows(Name)
            End If
            ' An unknown name yields an all-zero Rectangle, not an error.
            Return Nothing

        End Get
    End Property

    Public Sub Add(ByVal Name As String, ByVal Bounds As System.Drawing.Rectangle)
        ' Dictionary.Add throws on a duplicate key, so an existing entry is removed first and the
        ' newest bounds win.
        If _Windows.ContainsKey(Name) = True Then
            _Windows.Remove(Name)
        End If
        _Windows.Add(Name, Bounds)
    End Sub

    Public Sub Remove(ByVal Name As String)
        If _Windows.ContainsKey(Name) = True Then
            _Windows.Remove(Name)
        End If
    End Sub

    Public Sub Parse(ByVal x As XmlDocument)
        ' Earlier entries are discarded even when x is Nothing or holds no WindowManager element.
        _Windows.Clear()

        If Not x Is Nothing Then
            Dim XML As XmlNode = x.SelectSingleNode("//WindowManager")
            If Not XML Is Nothing Then
                Dim Att As XmlAttribute
                For Each W As XmlNode In XML.ChildNodes
                    Att = W.Attributes("Name")
                    If Not Att Is Nothing Then
                        Dim Name As String = XmlConvert.DecodeName(Att.Value)
                        Dim Bounds As New Rectangle
                        ' Missing or empty coordinates stay 0. The text is converted to Integer
                        ' implicitly, so a non-numeric value throws out of Parse, keeping the
                        ' windows read so far.
                        Att = W.Attributes("x")
                        If Not Att Is Nothing AndAlso Att.Value <> "" Then
                            Bounds.X = Att.Value
                        End If
                        Att = W.Attributes("y")
                        If Not Att Is Nothing AndAlso Att.Value <> "" Then
                            Bounds.Y = Att.Value
                        End If
                        Att = W.Attributes("w")
                        If Not Att Is Nothing AndAlso Att.Value <> "" Then
                            Bounds.Width = Att.Value
                        End If
                        Att = W.Attributes("h")
                        If Not Att Is Nothing AndAlso Att.Value <> "" Then
                            Bounds.Height = Att.Value
                        End If
                        If _Windows.ContainsKey(Name) Then
                            _Windows.Remove(Name)
                        End If
                        _Windows.Add(Name, Bounds)
                    End If
                Next
            End If
        End If

    End Sub

    Public Function ToXML() As String
        Dim s As String = "<WindowManager>"
        Dim b As Rectangle
        For Each k As String In _Windows.Keys
            b = _Windows.Item(k)
            ' An all-zero rectangle equals Nothing and is left out. EncodeName keeps names valid
            ' XML, turning "Main Form" into "Main_x0020_Form".
            If b <> Nothing Then
                s = s & "<Window Name='" & XmlConvert.EncodeName(k) & "' x='" & b.X & "' y='" & b.Y & "' w='" & b.Width & "' h='" & b.Height & "' />"
            End If
        Next
        s = s & "</WindowManager>"
        Return s
    End Function

    Public Shared Function FromXML(ByVal XML As XmlNode) As WindowManager
        Dim WM As New WindowManager
        ' Only direct Window children are read. One lacking any of the five attributes, or holding
        ' a non-numeric value, is skipped silently.
        For Each X As XmlNode In XML.SelectNodes("Window")
            Try
                WM.Add(XmlConvert.DecodeName(X.Attributes("Name").Value), New Rectangle(X.Attributes("x").Value, X.Attributes("y").Value, X.Attributes("w").Value, X.Attributes("h").Value))
            Catch

            End Try
        Next
        Return WM
    End Function

    Public Shared Function BringOnScreen(ByVal r As Rectangle) As Rectangle
        ' Negative coordinates are set to 0 before the screen is chosen, so a window on a monitor
        ' left of or above the primary is moved to that 0 edge. Screen.FromRectangle then picks
        ' the screen holding most of the rectangle.
        If r.X < 0 Then
            r.X = 0
        End If
        If r.Y < 0 Then
            r.Y = 0
        End If
        Dim sr As Rectangle = Screen.FromRectangle(r).WorkingArea

        If r.Left < sr.Left Then
            r.X = sr.Left
        End If
        If r.Top < sr.Top Then
            r.Y = sr.Top
        End If
        ' For a 1920x1040 working area at 0,0, a 400-wide window at X 1800 has Right 2200, so X
        ' becomes 1520. A window wider than the area ends up past its left edge.
        If r.Right > sr.Right Then
            r.X = sr.Right - r.Width
        End If
        If r.Bottom > sr.Bottom Then
            r.Y = sr.Bottom - r.Height
        End If
        Return r
    End Function

End Class
End Namespace

''' <summary>
''' Normal is 0, so an unset eLog value means Normal.
''' </summary>
Public Enum eLog As Integer
    Normal = 0
    Verbose = 1
End Enum

Public Delegate Sub dLog(ByVal Sender As Object, ByVal e As LogEventArgs)

Public Class LogEventArgs
    Inherits EventArgs

    Private _Data As String
    Private _Level As eLog

    Public Sub New(ByVal Data As String, ByVal Level As eLog)
        _Data = Data
        _Level = Level
    End Sub

    Public ReadOnly Property Data() As String
        Get
            Return _Data
        End Get
    End Property

    Public ReadOnly Property Level() As eLog
        Get
            Return _Level
        End Get
    End Property
End Class

' The log class of RalsaVia.Classes lives here, so every part above this library shares it.
Namespace Global.RalsaVia.Classes
Public Class Log
    ''' <summary>
    ''' Defaults to the executable's name without its extension.
    ''' </summary>
    Private _Name As String = System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)
    Private _Filename As String = ""
    Private _Directory As String = ""
    Private _On As Boolean = True
    Private _Level As Global.RalsaVia.Virtualization.eLog = Global.RalsaVia.Virtualization.eLog.Normal

    ''' <summary>
    ''' Raised for each entry written through Add(Data, Level).
    ''' </summary>
    Public Event Added As Global.RalsaVia.Virtualization.dLog

    ''' <summary>
    ''' Folder of the log file; empty means the parent folder of UserAppDataPath.
    ''' </summary>
    Public Property Directory() As String
        Get
            If _Directory = "" Then Return IO.Path.GetDirectoryName(Application.UserAppDataPath)
            Return _Directory
        End Get
        Set(ByVal value As String)
            _Directory = value
        End Set
    End Property

    ''' <summary>
    ''' When False, Add writes nothing.
    ''' </summary>
    Public Property [On]() As Boolean
        Get
            Return _On
        End Get
        Set(ByVal value As Boolean)
            _On = value
        End Set
    End Property

    ''' <summary>
    ''' Highest level written; entries above it are dropped.
    ''' </summary>
    Public Property Level() As Global.RalsaVia.Virtualization.eLog
        Get
            Return _Level
        End Get
        Set(ByVal value As Global.RalsaVia.Virtualization.eLog)
            _Level = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property Filename() As String
        Get
            If _Filename = "" Then
                Dim I As Integer = 0
                ' The first pass uses no suffix. Each name that already exists adds "_1", "_2" and
                ' so on, and the clock is read again on every pass.
                Do While _Filename = "" OrElse System.IO.File.Exists(_Filename)
                    Dim dNow As DateTime = Now
                    Dim s As String = ""
                    If I > 0 Then
                        s = "_" & CStr(I)
                    End If
                    ' Placed in Directory (by default the parent folder of UserAppDataPath). Month,
                    ' day, hour and minute are not zero-padded, as in "Name Y-M-D H.M.log".
                    _Filename = System.IO.Path.Combine(Directory, Name) & " " & dNow.Year.ToString & "-" & dNow.Month.ToString & "-" & dNow.Day.ToString & " " & dNow.Hour.ToString & "." & dNow.Minute.ToString & s & ".log"
                    I += 1
                Loop
            End If
            ' Once chosen, the name is kept for this object, so later entries go to the same file
            ' even as time passes.
            Return _Filename
        End Get
        Set(ByVal value As String)
            _Filename = value
        End Set
    End Property

    Public Sub Add(ByVal Data As String)
        If Not _On Then Return
        Try
            ' Each line starts with the current time and four spaces. Failures such as a locked
            ' file are swallowed, so logging never throws.
            System.IO.File.AppendAllText(Filename, Now.ToString & "    " & Data & vbNewLine)
        Catch

        End Try
    End Sub

    Public Sub Add(ByVal Data As String, ByVal Level As Global.RalsaVia.Virtualization.eLog)
        If Not _On OrElse Level > _Level Then Return
        Add(Data)
        RaiseEvent Added(Me, New Global.RalsaVia.Virtualization.LogEventArgs(Data, Level))
    End Sub
End Class
End Namespace

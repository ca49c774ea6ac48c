' Collects Win32 window message numbers in one Integer enum, so callers can use names instead of
' raw numbers. Most members are system messages below WM_USER (&H400). The WM_CAP, WM_PSD,
' WM_CHOOSEFONT and WM_ADSPROP groups and WM_CPL_LAUNCHED are offsets from WM_USER, which only
' mean something to the window class that defines them. The last few members are flags and indexes
' for other calls, not messages. Several names share one number, so ToString or Enum.GetName on
' such a value may return any of them.
Namespace Enums

Public Enum WindowsMessages
        ''' <summary>
        ''' Members are listed roughly in reverse alphabetical order, not by value, so a numeric
        ''' range cannot be read off by position.
        ''' </summary>
        WM_XBUTTONUP = &H20C
        WM_XBUTTONDOWN = &H20B
        WM_XBUTTONDBLCLK = &H20D
        WM_WNT_CONVERTREQUESTEX = &H109
        ''' <summary>
        ''' WM_WININICHANGE and WM_SETTINGCHANGE are both &amp;H1A, so a Select Case on this enum
        ''' treats them as one case.
        ''' </summary>
        WM_WININICHANGE = &H1A
        WM_WINDOWPOSCHANGING = &H46
        WM_WINDOWPOSCHANGED = &H47
        WM_VSCROLLCLIPBOARD = &H30A
        WM_VSCROLL = &H115
        WM_VKEYTOITEM = &H2E
        WM_USERCHANGED = &H54
        ''' <summary>
        ''' WM_USER (&amp;H400 = 1024) is the base of the private-message expressions below.
        ''' </summary>
        WM_USER = &H400
        WM_UPDATEUISTATE = &H128
        WM_UNINITMENUPOPUP = &H125
        WM_UNDO = &H304
        WM_TIMER = &H113
        WM_TIMECHANGE = &H1E
        WM_TCARD = &H52
        WM_SYSKEYUP = &H105
        WM_SYSKEYDOWN = &H104
        WM_SYSDEADCHAR = &H107
        WM_SYSCOMMAND = &H112
        WM_SYSCOLORCHANGE = &H15
        WM_SYSCHAR = &H106
        WM_SYNCPAINT = &H88
        WM_STYLECHANGING = &H7C
        WM_STYLECHANGED = &H7D
        WM_SPOOLERSTATUS = &H2A
        WM_SIZING = &H214
        WM_SIZECLIPBOARD = &H30B
        WM_SIZE = &H5
        WM_SHOWWINDOW = &H18
        WM_SETTINGCHANGE = &H1A
        WM_SETTEXT = &HC
        WM_SETREDRAW = &HB
        WM_SETICON = &H80
        WM_SETHOTKEY = &H32
        WM_SETFOCUS = &H7
        WM_SETCURSOR = &H20
        WM_RENDERFORMAT = &H305
        WM_RENDERALLFORMATS = &H306
        WM_RBUTTONUP = &H205
        WM_RBUTTONDBLCLK = &H206
        ''' <summary>
        ''' A hex literal takes its sign only from bit 31 of a 32-bit Integer, so &amp;HCCCD is the
        ''' positive 52429.
        ''' </summary>
        WM_RASDIALEVENT = &HCCCD
        WM_QUEUESYNC = &H23
        WM_QUERYUISTATE = &H129
        WM_QUERYOPEN = &H13
        WM_QUERYNEWPALETTE = &H30F
        WM_QUERYENDSESSION = &H11
        WM_QUERYDRAGICON = &H37
        WM_PSD_YAFULLPAGERECT = &H406
        ''' <summary>
        ''' The page-setup messages run from &amp;H400 to &amp;H406. They reuse &amp;H400 and
        ''' &amp;H401, which WM_CAP_START, WM_CAP_GET_CAPSTREAMPTR and WM_CHOOSEFONT_GETLOGFONT also
        ''' use. This works because each group targets a different window class.
        ''' </summary>
        WM_PSD_PAGESETUPDLG = (&H400 + 0)
        WM_PSD_MARGINRECT = &H403
        WM_PSD_GREEKTEXTRECT = &H404
        WM_PSD_FULLPAGERECT = &H401
        WM_PSD_ENVSTAMPRECT = &H405
        WM_PRINTCLIENT = &H318
        WM_PRINT = &H317
        WM_POWERBROADCAST = &H218
        WM_POWER = &H48
        WM_PENWINLAST = &H38F
        WM_PASTE = &H302
        WM_PARENTNOTIFY = &H210
        WM_PALETTEISCHANGING = &H310
        WM_PALETTECHANGED = &H311
        WM_PAINTICON = &H26
        WM_PAINT = &HF
        ''' <summary>
        ''' Written in decimal: 67 is &amp;H43.
        ''' </summary>
        WM_OTHERWINDOWDESTROYED = 67
        WM_NULL = &H0
        WM_NOTIFYFORMAT = &H55
        WM_NOTIFY = &H4E
        WM_NEXTMENU = &H213
        WM_NEXTDLGCTL = &H28
        WM_NCXBUTTONUP = &HAC
        WM_NCXBUTTONDOWN = &HAB
        WM_NCXBUTTONDBLCLK = &HAD
        WM_NCRBUTTONUP = &HA5
        WM_NCRBUTTONDOWN = &HA4
        WM_NCRBUTTONDBLCLK = &HA6
        WM_NCPAINT = &H85
        WM_NCMOUSEMOVE = &HA0
        WM_NCMOUSELEAVE = &H2A2
        WM_NCMOUSEHOVER = &H2A0
        WM_NCMBUTTONUP = &HA8
        WM_NCMBUTTONDOWN = &HA7
        WM_NCLBUTTONUP = &HA2
        WM_NCHITTEST = &H84
        WM_NCDESTROY = &H82
        WM_NCCALCSIZE = &H83
        WM_NCACTIVATE = &H86
        WM_MOVING = &H216
        WM_MOVE = &H3
        WM_MOUSEWHEEL = &H20A
        WM_MOUSELEAVE = &H2A3
        WM_MOUSEHOVER = &H2A1
        WM_MOUSEFIRST = &H200
        WM_MOUSEACTIVATE = &H21
        WM_MENUSELECT = &H11F
        WM_MENUGETOBJECT = &H124
        WM_MENUCOMMAND = &H126
        WM_MENUCHAR = &H120
        WM_MEASUREITEM = &H2C
        WM_MDITILE = &H226
        WM_MDISETMENU = &H230
        WM_MDIREFRESHMENU = &H234
        WM_MDINEXT = &H224
        WM_MDIMAXIMIZE = &H225
        WM_MDIICONARRANGE = &H228
        WM_MDIGETACTIVE = &H229
        WM_MDIDESTROY = &H221
        WM_MDICASCADE = &H227
        WM_MBUTTONUP = &H208
        WM_MBUTTONDOWN = &H207
        WM_MBUTTONDBLCLK = &H209
        WM_LBUTTONDOWN = &H201
        WM_LBUTTONDBLCLK = &H203
        WM_KILLFOCUS = &H8
        WM_KEYUP = &H101
        ''' <summary>
        ''' WM_KEYFIRST and WM_KEYDOWN share &amp;H100, the lower bound of the key-message range.
        ''' </summary>
        WM_KEYFIRST = &H100
        WM_KEYDOWN = &H100
        WM_INTERIM = &H10C
        WM_INPUTLANGCHANGEREQUEST = &H50
        WM_INPUTLANGCHANGE = &H51
        WM_INITMENUPOPUP = &H117
        WM_INITMENU = &H116
        WM_INITDIALOG = &H110
        WM_IMEKEYUP = &H291
        WM_IMEKEYDOWN = &H290
        WM_IME_STARTCOMPOSITION = &H10D
        WM_IME_REQUEST = &H288
        WM_IME_REPORT = &H280
        WM_IME_KEYLAST = &H10F
        WM_IME_ENDCOMPOSITION = &H10E
        WM_IME_CONTROL = &H283
        WM_IME_COMPOSITIONFULL = &H284
        WM_IME_CHAR = &H286
        WM_HSCROLLCLIPBOARD = &H30E
        WM_HOTKEY = &H312
        WM_HANDHELDLAST = &H35F
        WM_HANDHELDFIRST = &H358
        WM_GETTEXTLENGTH = &HE
        WM_GETTEXT = &HD
        WM_GETOBJECT = &H3D
        WM_GETICON = &H7F
        WM_GETHOTKEY = &H33
        WM_GETFONT = &H31
        WM_GETDLGCODE = &H87
        ''' <summary>
        ''' WM_FORWARDMSG and WM_AFXLAST are both &amp;H37F.
        ''' </summary>
        WM_FORWARDMSG = &H37F
        WM_FONTCHANGE = &H1D
        WM_EXITSIZEMOVE = &H232
        WM_EXITMENULOOP = &H212
        WM_ERASEBKGND = &H14
        WM_ENTERSIZEMOVE = &H231
        WM_ENTERMENULOOP = &H211
        WM_ENTERIDLE = &H121
        WM_ENDSESSION = &H16
        WM_DROPFILES = &H233
        WM_DRAWITEM = &H2B
        WM_DRAWCLIPBOARD = &H308
        WM_DISPLAYCHANGE = &H7E
        WM_DEVMODECHANGE = &H1B
        WM_DEVICECHANGE = &H219
        WM_DESTROYCLIPBOARD = &H307
        WM_DESTROY = &H2
        WM_DEADCHAR = &H103
        WM_DDE_UNADVISE = &H3E3
        WM_DDE_REQUEST = &H3E6
        WM_DDE_POKE = &H3E7
        WM_DDE_LAST = &H3E8
        ''' <summary>
        ''' DDE messages span WM_DDE_FIRST (&amp;H3E0) to WM_DDE_LAST (&amp;H3E8), with both ends
        ''' included.
        ''' </summary>
        WM_DDE_FIRST = &H3E0
        WM_DDE_DATA = &H3E5
        WM_DDE_ADVISE = &H3E2
        WM_CUT = &H300
        WM_CTLCOLORSTATIC = &H138
        WM_CTLCOLORSCROLLBAR = &H137
        WM_CTLCOLORMSGBOX = &H132
        WM_CTLCOLORLISTBOX = &H134
        WM_CTLCOLOREDIT = &H133
        WM_CTLCOLORDLG = &H136
        WM_CTLCOLORBTN = &H135
        WM_CREATE = &H1
        ''' <summary>
        ''' Refers to WM_USER in the same enum: 1024 + 1001 = 2025 (&amp;H7E9).
        ''' </summary>
        WM_CPL_LAUNCHED = (WM_USER + 1001)
        WM_COPYDATA = &H4A
        WM_CONVERTRESULT = &H10B
        WM_CONVERTREQUESTEX = &H108
        WM_CONVERTREQUEST = &H10A
        WM_CONTEXTMENU = &H7B
        WM_COMPAREITEM = &H39
        WM_COMMNOTIFY = &H44
        WM_COMMAND = &H111
        WM_CLOSE = &H10
        WM_CLEAR = &H303
        ''' <summary>
        ''' &amp;H400 + 101 is &amp;H465 and &amp;H400 + 102 is &amp;H466, so WM_CHOOSEFONT_SETFLAGS
        ''' has the same value as WM_CAP_SET_CALLBACK_ERRORW.
        ''' </summary>
        WM_CHOOSEFONT_SETLOGFONT = (&H400 + 101)
        WM_CHOOSEFONT_SETFLAGS = (&H400 + 102)
        WM_CHOOSEFONT_GETLOGFONT = (&H400 + 1)
        WM_CHILDACTIVATE = &H22
        WM_CHANGEUISTATE = &H127
        WM_CHANGECBCHAIN = &H30D
        ''' <summary>
        ''' Capture messages run from WM_CAP_START (1024) to WM_CAP_END (1205). Each W member sits
        ''' 100 above its A counterpart, inside WM_CAP_UNICODE_START (1124) to WM_CAP_UNICODE_END
        ''' (1205). For example, WM_CAP_PAL_SAVEA is 1024 + 81 = 1105 and WM_CAP_PAL_SAVEW is 1024 +
        ''' 181 = 1205.
        ''' </summary>
        WM_CAP_UNICODE_START = (1024 + 100)
        WM_CAP_UNICODE_END = (1024 + 181)
        WM_CAP_STOP = (&H400 + 68)
        WM_CAP_START = &H400
        WM_CAP_SINGLE_FRAME_OPEN = (&H400 + 70)
        WM_CAP_SINGLE_FRAME_CLOSE = (&H400 + 71)
        WM_CAP_SINGLE_FRAME = (&H400 + 72)
        WM_CAP_SET_USER_DATA = (&H400 + 9)
        WM_CAP_SET_SEQUENCE_SETUP = (&H400 + 64)
        WM_CAP_SET_SCROLL = (&H400 + 55)
        WM_CAP_SET_SCALE = (&H400 + 53)
        WM_CAP_SET_PREVIEWRATE = (&H400 + 52)
        WM_CAP_SET_PREVIEW = (&H400 + 50)
        WM_CAP_SET_OVERLAY = (&H400 + 51)
        WM_CAP_SET_MCI_DEVICEW = (&H400 + 166)
        WM_CAP_SET_CALLBACK_YIELD = (&H400 + 4)
        WM_CAP_SET_CALLBACK_WAVESTREAM = (&H400 + 7)
        WM_CAP_SET_CALLBACK_STATUSA = (&H400 + 3)
        WM_CAP_SET_CALLBACK_FRAME = (&H400 + 5)
        WM_CAP_SET_CALLBACK_ERRORW = (&H400 + 102)
        WM_CAP_SET_CALLBACK_CAPCONTROL = (&H400 + 85)
        WM_CAP_SET_AUDIOFORMAT = (&H400 + 35)
        WM_CAP_SEQUENCE_NOFILE = (&H400 + 63)
        WM_CAP_SEQUENCE = (&H400 + 62)
        WM_CAP_PAL_SAVEW = (&H400 + 181)
        WM_CAP_PAL_SAVEA = (&H400 + 81)
        WM_CAP_PAL_PASTE = (&H400 + 82)
        WM_CAP_PAL_OPENW = (&H400 + 180)
        WM_CAP_PAL_OPENA = (&H400 + 80)
        WM_CAP_PAL_MANUALCREATE = (&H400 + 84)
        WM_CAP_PAL_AUTOCREATE = (&H400 + 83)
        WM_CAP_GRAB_FRAME = (&H400 + 60)
        WM_CAP_GET_USER_DATA = (&H400 + 8)
        WM_CAP_GET_STATUS = (&H400 + 54)
        WM_CAP_GET_SEQUENCE_SETUP = (&H400 + 65)
        WM_CAP_GET_MCI_DEVICEW = (&H400 + 167)
        WM_CAP_GET_MCI_DEVICEA = (&H400 + 67)
        WM_CAP_GET_CAPSTREAMPTR = (&H400 + 1)
        WM_CAP_GET_AUDIOFORMAT = (&H400 + 36)
        WM_CAP_FILE_SET_INFOCHUNK = (&H400 + 24)
        WM_CAP_FILE_SET_CAPTURE_FILEW = (&H400 + 120)
        WM_CAP_FILE_SET_CAPTURE_FILEA = (&H400 + 20)
        WM_CAP_FILE_SAVEDIBW = (&H400 + 125)
        WM_CAP_FILE_SAVEDIBA = (&H400 + 25)
        WM_CAP_FILE_SAVEASW = (&H400 + 123)
        WM_CAP_FILE_SAVEASA = (&H400 + 23)
        WM_CAP_FILE_GET_CAPTURE_FILEW = (&H400 + 121)
        WM_CAP_FILE_GET_CAPTURE_FILEA = (&H400 + 21)
        WM_CAP_FILE_ALLOCATE = (&H400 + 22)
        ''' <summary>
        ''' WM_CAP_END takes its value from WM_CAP_UNICODE_END, so it equals WM_CAP_PAL_SAVEW (1205)
        ''' and moves whenever that member changes.
        ''' </summary>
        WM_CAP_END = WM_CAP_UNICODE_END
        WM_CAP_EDIT_COPY = (&H400 + 30)
        WM_CAP_DRIVER_GET_VERSIONW = (&H400 + 113)
        WM_CAP_DRIVER_GET_VERSIONA = (&H400 + 13)
        WM_CAP_DRIVER_GET_NAMEA = (&H400 + 12)
        WM_CAP_DRIVER_GET_CAPS = (&H400 + 14)
        WM_CAP_DRIVER_DISCONNECT = (&H400 + 11)
        WM_CAP_DRIVER_CONNECT = (&H400 + 10)
        WM_CAP_DLG_VIDEOSOURCE = (&H400 + 42)
        WM_CAP_DLG_VIDEOFORMAT = (&H400 + 41)
        WM_CAP_DLG_VIDEODISPLAY = (&H400 + 43)
        WM_CAP_DLG_VIDEOCOMPRESSION = (&H400 + 46)
        WM_CANCELMODE = &H1F
        WM_APPCOMMAND = &H319
        ''' <summary>
        ''' &amp;H8000 is the positive 32768 here; messages from WM_APP upward are for private use
        ''' inside one application.
        ''' </summary>
        WM_APP = &H8000
        WM_AFXLAST = &H37F
        ''' <summary>
        ''' Property-page notifications at WM_USER + 1102 to + 1111, that is 2126 to 2135.
        ''' </summary>
        WM_ADSPROP_NOTIFY_SHOW_ERROR_DIALOG = (&H400 + 1111)
        WM_ADSPROP_NOTIFY_SETFOCUS = (&H400 + 1105)
        WM_ADSPROP_NOTIFY_PAGEHWND = (&H400 + 1102)
        WM_ADSPROP_NOTIFY_EXIT = (&H400 + 1107)
        WM_ADSPROP_NOTIFY_CHANGE = (&H400 + 1103)
        WM_ADSPROP_NOTIFY_APPLY = (&H400 + 1104)
        WM_ACTIVATEAPP = &H1C
        ''' <summary>
        ''' These last members are not messages. ICON_SMALL picks the small icon for WM_GETICON and
        ''' WM_SETICON, SMTO_ABORTIFHUNG is a SendMessageTimeout flag, GCL_HICONSM is a GetClassLong
        ''' index and GA_ROOT is a GetAncestor flag. ICON_SMALL equals WM_NULL (0), and
        ''' SMTO_ABORTIFHUNG and GA_ROOT both equal WM_DESTROY (2).
        ''' </summary>
        ICON_SMALL = 0
        SMTO_ABORTIFHUNG = &H2
        GCL_HICONSM = (-34)
        GA_ROOT = 2
    End Enum
End Namespace

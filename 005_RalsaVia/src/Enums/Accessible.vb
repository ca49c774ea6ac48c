' Names accessibility object identifiers that pick a part of a window, plus a second set of ObjID_
' numbers, all in one Integer enum.
Namespace Enums

Public Enum Accessible
    OBJID_WINDOW = &H0
    ''' <summary>
    ''' Eight-digit hex literals are Integer, so these values count down from -1 (system menu) to
    ''' -12 at OBJID_QUERYCLASSNAMEIDX, and OBJID_NATIVEOM is -16.
    ''' </summary>
    OBJID_SYSMENU = &HFFFFFFFF
    OBJID_TITLEBAR = &HFFFFFFFE
    OBJID_MENU = &HFFFFFFFD
    OBJID_CLIENT = &HFFFFFFFC
    OBJID_VSCROLL = &HFFFFFFFB
    OBJID_HSCROLL = &HFFFFFFFA
    OBJID_SIZEGRIP = &HFFFFFFF9
    OBJID_CARET = &HFFFFFFF8
    OBJID_CURSOR = &HFFFFFFF7
    OBJID_ALERT = &HFFFFFFF6
    OBJID_SOUND = &HFFFFFFF5
    OBJID_QUERYCLASSNAMEIDX = &HFFFFFFF4
    OBJID_NATIVEOM = &HFFFFFFF0
    ''' <summary>
    ''' ObjID_UK shares 0 with OBJID_WINDOW, so turning 0 back into a name cannot show which of the
    ''' two was meant.
    ''' </summary>
    ObjID_UK = 0
    ObjID_EP = 2
    ObjID_RR = 9
    ObjID_MR = 6
    ObjID_SV = 5
    ObjID_CT = 4
    ObjID_PF = 10
    ObjID_DM = 3
    ObjID_DL = 8
    ObjID_MA = 11
    ObjID_GW = 12
    ObjID_MGW = 13
    ObjID_DXAREQ = 14
    ObjID_DXASV = 15
    ObjID_DXACONN = 16
    ObjID_ISC = 17
    ObjID_LNKRAS = 18
    ObjID_LNKTCP = 19
    ObjID_LNKTP4 = 20
    ObjID_LNKX25 = 21
    ObjID_DRC = 22
    ObjID_MTA = 23
    ObjID_DSA = 24
    ObjID_MDB = 26
    ObjID_PMDB = 27
    ObjID_LDXA = 28
    ObjID_SAA = 29
    ObjID_STKRAS = 30
    ObjID_STKTCP = 31
    ObjID_STKTP4 = 32
    ObjID_STKX25 = 33
    ObjID_MSV = 34
    ObjID_MLK = 35
    ObjID_ATP = 36
    ObjID_ATL = 37
    ObjID_DTL = 38
    ObjID_DSFirst = 1
    ObjID_Schema = 39
    ObjID_SchemaAttr = 40
    ObjID_SchemaObj = 41
    ObjID_ENC = 42
    ObjID_SDSA = 44
    ObjID_SMDB = 45
    ObjID_SMTA = 46
    ObjID_ADDIN = 47
    ObjID_EXT = 48
End Enum
End Namespace

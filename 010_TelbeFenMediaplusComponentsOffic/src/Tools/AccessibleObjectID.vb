' Names the standard Win32 accessible object identifiers as unsigned values, so callers can pass
' them where an unsigned identifier is expected.
Namespace Tools
Public Enum AccessibleObjectID As UInteger
    OBJID_WINDOW = &H0%
    ''' <summary>
    ''' Identifiers other than the window are the negative numbers -1 down to -11, written as 32-bit
    ''' two's-complement unsigned values.
    ''' </summary>
    OBJID_SYSMENU = &HFFFFFFFFUI
    OBJID_TITLEBAR = &HFFFFFFFEUI
    OBJID_MENU = &HFFFFFFFDUI
    OBJID_CLIENT = &HFFFFFFFCUI
    OBJID_VSCROLL = &HFFFFFFFBUI
    OBJID_HSCROLL = &HFFFFFFFAUI
    OBJID_SIZEGRIP = &HFFFFFFF9UI
    OBJID_CARET = &HFFFFFFF8UI
    OBJID_CURSOR = &HFFFFFFF7UI
    OBJID_ALERT = &HFFFFFFF6UI
    OBJID_SOUND = &HFFFFFFF5UI
End Enum

End Namespace

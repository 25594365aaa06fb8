Namespace Tools
    ''' <summary>
    ''' The object identifiers of a window that AccessibleObjectFromWindow takes (OBJID_ values of
    ''' the Windows accessibility API).
    ''' </summary>
    Public Enum AccessibleObjectID As UInteger
        OBJID_WINDOW = 0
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

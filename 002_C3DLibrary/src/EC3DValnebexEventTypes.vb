''' <summary>
''' Pairs a side (left, right, general) with an event kind (foot contact, foot off, general), plus
''' None. Values follow declaration order from 0, so an unset variable equals LeftFootContact, not
''' None.
''' </summary>
Public Enum EC3DValnebexEventTypes
    LeftFootContact
    LeftFootOff
    LeftGeneral
    RightFootContact
    RightFootOff
    RightGeneral
    GeneralFootContact
    GeneralFootOff
    GeneralGeneral
    None
End Enum

Public Class AboutBoxViewModel
    Public Property VersionString As String = "proEclipse 1.3.1.118253h"
    ''' <summary>
    ''' Visual Basic strings have no escape sequences, so Replace turns the literal backslash code
    ''' into the symbol.
    ''' </summary>
    Public Property CopyrightString As String = "Copyright \x00A9 2019 Valnebex Motion Systems Ltd. All rights reserved.".Replace("\x00A9", "©")
    Public Property AllRightsReservedString As String = "Valnebex\x00AE is a registered trademark of ZENRILIA Plc.".Replace("\x00AE", "®")

    Public Property DescriptionString As String = "Data Management for Valnebex Software"

End Class

Namespace C3DLibrary
Public Module C3DLibraryVersionInfo
    ' The components of the version number
    Friend Const C3DLIBRARY_VERSION_MAJOR As Integer = 1
    Friend Const C3DLIBRARY_VERSION_MINOR As Integer = 3
    Friend Const C3DLIBRARY_VERSION_POINT As Integer = 1

    ' Source control system used (e.g. CVS, SVN, Perforce)
    Friend Const C3DLIBRARY_VERSION_REVISION_CONTROL_SYSTEM As String = "hg"
    ' An integer that should be zero in release builds, but can be set otherwise
    Friend Const C3DLIBRARY_VERSION_REVISION As Integer = 118253
    ' A usefully monotonically increasing revision number.  
    ' VisualStudio and System.Version limit revision to 65535
    Friend Const C3DLIBRARY_VERSION_MONOTONIC_REVISION As Integer = 218253
    ' String uniquely identifying build in source control system (e.g. public revision string)
    Friend Const C3DLIBRARY_VERSION_PUBLIC_REVISION_STRING As String = "118253h"

    ' Short string describing type of release.  Empty for final release.
    Friend Const C3DLIBRARY_VERSION_RELEASE As String = ""

    ' Supplemental version details (Alpha, Beta, etc.)
    Friend Const C3DLIBRARY_VERSION_SUPPLEMENTAL As String = ""

    ' The code origin, typically branch or clone (e.g. integration, SDK_3_2_x )
    Friend Const C3DLIBRARY_VERSION_BRANCH As String = "Release_ProEclipse_1.3.x"
    ' The code repository used (e.g. trunk)
    Friend Const C3DLIBRARY_VERSION_REPOSITORY As String = "https://repos.samplecorp.example/swmain"
    ' A string uniquely identifying the remote source control changeset committed during build
    Friend Const C3DLIBRARY_VERSION_CHANGESET As String = "c70c347b19e1"
    ' A string uniquely identifying the local source control changeset committed during build
    Friend Const C3DLIBRARY_VERSION_LOCAL_CHANGESET As String = "c70c347b19e1"
    ' A string uniquely identifing the local branch (used where there is no momentum analogue to the remote branch)
    Friend Const C3DLIBRARY_VERSION_LOCAL_BRANCH As String = "Release_ProEclipse_1.3.x"

    ' The full version number as a string.
    Friend Const C3DLIBRARY_FULL_VERSION_STRING As String = "1.3.1.118253h"
    ' A simplified version number containing only numbers + dots
    Friend Const C3DLIBRARY_VERSION_STRING As String = "1.3.1"

    ' The full company name
    Friend Const C3DLIBRARY_COMPANY As String = "Samplecorp Instruments"
    ' The full copyright string.  Expects the © character to be encoded as "\xA9"  
    Friend Const C3DLIBRARY_COPYRIGHT As String = "Copyright \x00A9 2019 Samplecorp Instruments. All rights reserved."
    ' The full trademark string.  Expects the ® character to be encoded as "\xAE"  
    Friend Const C3DLIBRARY_TRADEMARK As String = "Samplecorp\x00AE is a registered trademark of Holdingex Group."
    ' The original project name (typically the same as the shortname of the exported binary)
    Friend Const C3DLIBRARY_PROJECT_NAME As String = "C3DLibrary"

    ' The assembly version resource
    Friend Const C3DLIBRARY_ASSEMBLY_VERSION As String = "1.3.1.0"
    ' The Win32 file version resource
    Friend Const C3DLIBRARY_FILE_VERSION As String = "1.3.1.118253"
End Module
End Namespace

' Holds build and version metadata as compile-time Friend constants, visible only inside this
' assembly. The composite strings repeat the numeric parts: the full version string joins major,
' minor and point with the public revision string, and the file version ends with the numeric
' revision, while the assembly version fixes that fourth part at zero.
Option Explicit
Option Strict On
Option Infer Off

Namespace EclipseBrowserWrapperForWPF
	Public Module EclipseBrowserWrapperForWPFVersionInfo
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_MAJOR As Integer = 1
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_MINOR As Integer = 3
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_POINT As Integer = 1
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_REVISION_CONTROL_SYSTEM As String = "hg"
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_REVISION As Integer = 118253
		''' <summary>
		''' The monotonic revision here is the plain revision plus 100000 (118253 becomes 218253).
		''' </summary>
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_MONOTONIC_REVISION As Integer = 218253
		''' <summary>
		''' The public revision string is the revision number with a one-letter suffix, and it
		''' reappears as the last part of the full version string.
		''' </summary>
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_PUBLIC_REVISION_STRING As String = "118253h"
		''' <summary>
		''' Release and supplemental are empty, and neither appears in the version strings below.
		''' </summary>
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_RELEASE As String = ""
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_SUPPLEMENTAL As String = ""
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_BRANCH As String = "Release_ProEclipse_1.3.x"
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_REPOSITORY As String = "https://repos.valnebex.example/swmain"
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_CHANGESET As String = "c70c347b19e1"
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_LOCAL_CHANGESET As String = "c70c347b19e1"
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_LOCAL_BRANCH As String = "Release_ProEclipse_1.3.x"

		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_FULL_VERSION_STRING As String = "1.3.1.118253h"
	    Friend Const ECLIPSEBROWSERWRAPPERFORWPF_VERSION_STRING As String = "1.3.1"

		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_COMPANY As String = "Valnebex Motion Systems Ltd"
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_COPYRIGHT As String =  _
		  "Copyright \x00A9 2019 Valnebex Motion Systems Ltd. All rights reserved."
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_TRADEMARK As String =  _
		  "Valnebex\x00AE is a registered trademark of ZENRILIA Plc."
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_PROJECT_NAME As String = "EclipseBrowserWrapperForWPF"
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_ASSEMBLY_VERSION As String = "1.3.1.0"
		Friend Const ECLIPSEBROWSERWRAPPERFORWPF_FILE_VERSION As String = "1.3.1.118253"
	End Module
End Namespace

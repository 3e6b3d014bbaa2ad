' Holds process-wide state, constants, native imports and small helpers as one VB module, so every
' member is shared and callable without qualification. GetPublicDocumentsFolder resolves the
' shared documents folder through SHGetKnownFolderPath, creates two nested subfolders under it and
' caches both paths. InitSearchSchemes, AddNewSearchScheme and DeleteSearchScheme build on that
' path to fill and change the observable SearchSchemes collection. The Get* conversion helpers
' turn optional strings into typed values with a fallback, with doubles written and read in the
' invariant culture. Date, colour and name helpers give fixed string and integer formats.
Imports System.Text
Imports System.IO
Imports System.Windows.Forms
Imports System.Reflection
Imports System.Windows.Media

Namespace EclipseBrowser


    Public Module Globals

        ''' <summary>
        ''' Imports the C runtime's _controlfp with Cdecl: it sets the bits of the floating-point
        ''' control word selected by mask to those in newValue and returns the resulting word.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("msvcr120.dll", EntryPoint:="_controlfp", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl)> Public Function _controlfp(ByVal newValue As UInteger, ByVal mask As UInteger) As UInteger
        End Function
        ''' <summary>
        ''' Imports the C runtime's _fpreset, which reinitialises the floating-point package.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("msvcr120.dll", EntryPoint:="_fpreset", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl)> Public Function _fpreset() As Integer
        End Function

        ''' <summary>
        ''' This overload marshals the Guid as a pointer and the path as a managed string.
        ''' GetPublicDocumentsFolder passes an IntPtr, so overload resolution picks the Declare
        ''' version below instead.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("shell32.dll")> _
        Private Function SHGetKnownFolderPath(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStruct)> _
             ByVal rfid As Guid, _
             ByVal dwFlags As UInteger, _
             ByVal hToken As IntPtr, _
             ByRef pszPath As String) As Integer
        End Function

        'alternative with other configuration but more than 260 chars
        Public Declare Function SHGetKnownFolderPath Lib "shell32" _
          (ByRef knownFolder As Guid, _
           ByVal flags As UInteger, _
           ByVal htoken As System.IntPtr, _
           ByRef path As System.IntPtr) _
      As Integer

        Friend Const REG_VALNEBEX_LOCATION = "HKEY_CURRENT_USER\Software\Valnebex\Eclipse\Preferences"

        ''' <summary>
        ''' File names only; ColumnLayoutXMLPath joins the layout name to the result of
        ''' GetPublicDocumentsFolder().
        ''' </summary>
        Public Const EclipseColumnLayoutFilename As String = "EclipseColumnLayout.xml"
        Public Const EclipseColumnTypesFilename As String = "EclipseColumnTypes.xml"
        ''' <summary>
        ''' Folder names that GetPublicDocumentsFolder appends, EclipseFolder nested inside
        ''' ValnebexFolder.
        ''' </summary>
        Public Const EclipseFolder As String = "Eclipse"
        Public Const ValnebexFolder As String = "Valnebex"
        Public Const NexusFolder As String = "Nexus"
        Public Const NexusExecutable As String = "Nexus.exe"

        Friend HostApplicationName As String = ""
        Friend InitialFolder As String = "C:\"
        Friend NextID As Integer = 0
        Friend NodeToBeRenamed As EclipseNodeViewModel = Nothing
        Friend AllMetaDataKeys As New List(Of String)

        ''' <summary>
        ''' Binds the ANSI entry point, so lpReturnedString must be a string the caller has already
        ''' filled to nSize characters; the API writes the value into that buffer and returns the
        ''' count copied.
        ''' </summary>
        Friend Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
                   (ByVal lpApplicationName As String, _
                    ByVal lpKeyName As String, _
                    ByVal lpDefault As String, _
                    ByVal lpReturnedString As String, _
                    ByVal nSize As Integer, _
                    ByVal lpFileName As String) As Integer

        ''' <summary>
        ''' Boolean.ToString gives "True" and "False" regardless of culture, which Convert.ToBoolean
        ''' in GetBoolean reads back.
        ''' </summary>
        Friend TRUE_STRING = (True).ToString
        Friend FALSE_STRING = (False).ToString

        'Global Timer / test function
        Friend GlobalTimer As ClockTimer

        Friend ReadFusionXMLFile As Boolean = True
        Friend FusionXMLFilePath As String = String.Empty
        Friend FoundFusionDatabase As Boolean = False

        ''' <summary>
        ''' Observable, so views bound to it see the adds and removes made by InitSearchSchemes,
        ''' AddNewSearchScheme and DeleteSearchScheme.
        ''' </summary>
        Friend SearchSchemes As New ObjectModel.ObservableCollection(Of SearchQueryViewModel)
        Friend Const DefaultSearchSchemeName As String = "Untitled"

        Friend Function GetNextID() As Integer
            ' Starts at 0 and is kept between calls, so the first call returns 1. This counter is
            ' separate from NextID.
            Static ID As Integer = 0
            ID += 1
            Return ID
        End Function

        ''' <summary>
        ''' Appends every scheme file to SearchSchemes without clearing it first, so entries already
        ''' present stay.
        ''' </summary>
        Friend Sub InitSearchSchemes()
            Try
                'read in the defined search schemes from the public documents folders
                Dim SearchSchemePath = Path.Combine(Globals.GetPublicDocumentsFolder(True), SearchSchemeFolder)
                ' If GetPublicDocumentsFolder failed and returned "", Path.Combine yields just
                ' SearchSchemeFolder, which is then resolved against the current directory.
                If Not Directory.Exists(SearchSchemePath) Then
                    Directory.CreateDirectory(SearchSchemePath)
                End If


                ' The pattern becomes "*" & SearchSchemeExt, matching every file with that
                ' extension.
                For Each searchfile In Directory.GetFiles(SearchSchemePath, "*" & SearchSchemeExt)
                    ' Per-file Try: a file that SearchQueryViewModel cannot load is skipped and
                    ' the remaining files still load.
                    Try
                        SearchSchemes.Add(New SearchQueryViewModel(searchfile))
                    Catch ex As Exception

                    End Try
                Next
            Catch ex As Exception
                ' Reached only for folder-level failures such as creating or listing the
                ' directory.
                MessageBox.Show("Error in function InitSearchSchemes(): " & vbNewLine & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Asks for confirmation first. The file name is rebuilt from scheme.Name plus
        ''' SearchSchemeExt, so a renamed scheme's file is found only under its current name.
        ''' </summary>
        Friend Sub DeleteSearchScheme(scheme As SearchQueryViewModel)
            If MessageBox.Show("Delete Search Query: """ & scheme.Name & """?", "Delete?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Dim SearchSchemePath = Path.Combine(Globals.GetPublicDocumentsFolder(True), SearchSchemeFolder)
                ' A scheme added by AddNewSearchScheme but never written has no file, so only the
                ' collection entry is removed.
                If File.Exists(Path.Combine(SearchSchemePath, scheme.Name & SearchSchemeExt)) Then
                    File.Delete(Path.Combine(SearchSchemePath, scheme.Name & SearchSchemeExt))
                End If
                SearchSchemes.Remove(scheme)
            End If
        End Sub

        Friend Sub SaveSearchScheme(scheme As SearchQueryViewModel)

        End Sub

        ''' <summary>
        ''' The XML literal sets ReturnType to ST_Trial ("TRIAL") and an empty BaseScheme, and the
        ''' new view model gets DefaultSearchSchemeName, so several new schemes can share the name
        ''' "Untitled".
        ''' </summary>
        Friend Function AddNewSearchScheme() As SearchQueryViewModel
            'create new search scheme with DEFAULT values and the default search scheme name DefaultSearchSchemeName
            Dim NewQueryXML = <SearchScheme ReturnType=<%= Globals.ST_Trial %> BaseScheme=""
                                ></SearchScheme>

            ' The XElement copy constructor gives a separate element, so NewQueryXML itself is not
            ' handed to the view model.
            Dim NewQuery = New XElement(NewQueryXML)
            SearchSchemes.Add(New SearchQueryViewModel(NewQuery, DefaultSearchSchemeName))
            ' Add appends, so Last is the scheme created just above.
            Return SearchSchemes.Last

        End Function

        ''' <summary>
        ''' Known-folder id passed to SHGetKnownFolderPath in GetPublicDocumentsFolder.
        ''' </summary>
        Private GUID_PublicDocuments As Guid = New Guid("ED4824AF-DCE4-45A8-81E2-FC7965083634")

        'returns the path to the "Public Documents\Valnebex\Eclipse" folder
        'if the flag is set to false, only the Public Document\Valnebex path is returned
        Public Function GetPublicDocumentsFolder(Optional bIncludeApplicationDirectory As Boolean = True) As String

            ' Static locals keep both paths across calls; once ApplicationDocumentsFolder is set,
            ' later calls skip the native call and directory checks.
            Static DocumentsFolder As String = ""
            Static ApplicationDocumentsFolder As String = ""

            Try
                ' The cache test uses ApplicationDocumentsFolder alone; DocumentsFolder is filled
                ' during the same first successful pass.
                If Not String.IsNullOrEmpty(ApplicationDocumentsFolder) Then Return If(bIncludeApplicationDirectory, ApplicationDocumentsFolder, DocumentsFolder)

                Dim pPath As IntPtr
                ' A return of 0 is S_OK; the native call allocates pPath, and it is copied to a
                ' managed string before being released.
                If Globals.SHGetKnownFolderPath(GUID_PublicDocuments, 0, IntPtr.Zero, pPath) = 0 Then
                    ApplicationDocumentsFolder = (System.Runtime.InteropServices.Marshal.PtrToStringUni(pPath))
                    ' The native buffer is allocated with CoTaskMemAlloc, so it must be freed here
                    ' after the copy.
                    System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pPath)
                End If

                ' If the call failed, ApplicationDocumentsFolder is still "" and
                ' Directory.Exists("") is False, so the exception is thrown and caught below.
                If Not Directory.Exists(ApplicationDocumentsFolder) Then
                    Throw New Exception("Could not locate the Public Documents folder!")
                End If

                'next take the Valnebex documents folder
                ApplicationDocumentsFolder = Path.Combine(ApplicationDocumentsFolder, Globals.ValnebexFolder)
                ' Worked example: for a returned path P, DocumentsFolder becomes P\ValnebexFolder
                ' and ApplicationDocumentsFolder becomes P\ValnebexFolder\EclipseFolder, with each
                ' level created if missing.
                If Not Directory.Exists(ApplicationDocumentsFolder) Then
                    Directory.CreateDirectory(ApplicationDocumentsFolder)
                End If

                DocumentsFolder = ApplicationDocumentsFolder

                ApplicationDocumentsFolder = Path.Combine(ApplicationDocumentsFolder, Globals.EclipseFolder)
                If Not Directory.Exists(ApplicationDocumentsFolder) Then
                    Directory.CreateDirectory(ApplicationDocumentsFolder)
                End If

                Return If(bIncludeApplicationDirectory, ApplicationDocumentsFolder, DocumentsFolder)

            Catch ex As Exception
                ' Callers receive "" on failure and must handle it, as Path.Combine in
                ' InitSearchSchemes simply treats it as a relative base.
                MessageBox.Show("Could not access the Public Documents. Error message: " & ex.Message)
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Uses the default True argument, so the file sits in the innermost application folder.
        ''' </summary>
        Public ReadOnly Property ColumnLayoutXMLPath As String
            Get
                Return IO.Path.Combine(GetPublicDocumentsFolder(), EclipseColumnLayoutFilename)
            End Get
        End Property

        ''' <summary>
        ''' Invariant formatting always uses "." as the decimal point, so 1.5 gives "1.5" in any
        ''' culture and GetDouble(s) reads it back.
        ''' </summary>
        Public Function GetString(ByRef d As Double) As String
            Return d.ToString(Globalization.NumberFormatInfo.InvariantInfo)
        End Function

        ''' <summary>
        ''' Null or empty s returns the default d. Otherwise Convert.ToBoolean accepts "True" or
        ''' "False" in any letter case and throws FormatException for other text such as "1".
        ''' </summary>
        Public Function GetBoolean(ByRef s As String, ByRef d As Boolean) As Boolean
            If Not String.IsNullOrEmpty(s) Then
                Return Convert.ToBoolean(s)
            Else
                Return d
            End If
        End Function

        ''' <summary>
        ''' Null or empty s returns d; any other text goes to the invariant GetDouble(s) and throws
        ''' if it is not a number.
        ''' </summary>
        Public Function GetDouble(ByRef s As String, ByRef d As Double) As Double
            If Not String.IsNullOrEmpty(s) Then
                Return GetDouble(s)
            Else
                Return d
            End If
        End Function

        ''' <summary>
        ''' Parses as Double and then narrows with CSng, so precision beyond Single is dropped.
        ''' </summary>
        Public Function GetSingle(ByRef s As String, ByRef d As Single) As Single
            If Not String.IsNullOrEmpty(s) Then
                Return CSng(GetDouble(s))
            Else
                Return d
            End If
        End Function

        ''' <summary>
        ''' Unlike the other helpers, an empty string is returned as-is; only Nothing falls back to
        ''' d.
        ''' </summary>
        Public Function GetString(ByRef s As String, ByRef d As String) As String
            If s IsNot Nothing Then
                Return s
            Else
                Return d
            End If
        End Function

        ''' <summary>
        ''' Convert.ToInt32(String) uses the current culture and accepts only whole numbers, so
        ''' "1.5" throws FormatException.
        ''' </summary>
        Public Function GetInteger(ByRef s As String, ByRef d As Integer) As Integer
            If Not String.IsNullOrEmpty(s) Then
                Return Convert.ToInt32(s)
            Else
                Return d
            End If
        End Function

        ''' <summary>
        ''' Double.Parse with default styles allows thousands separators, so under invariant info
        ''' "1,5" parses as 15 rather than 1.5. Nothing throws ArgumentNullException.
        ''' </summary>
        Public Function GetDouble(ByRef s As String) As Double
            Return Double.Parse(s, Globalization.NumberFormatInfo.InvariantInfo)
        End Function

        ''' <summary>
        ''' Returns True when the shorter string is a prefix of the longer. Equal lengths go to the
        ''' Else branch and compare whole strings, and an empty string matches anything, e.g.
        ''' ("abc","ab") gives True and ("abc","abd") gives False.
        ''' </summary>
        Friend Function SubstringsEqual(str1 As String, str2 As String) As Boolean
            If str1.Length > str2.Length Then
                If str1.Substring(0, str2.Length) = str2 Then Return True
            Else
                If str2.Substring(0, str1.Length) = str1 Then Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Fixed-width digits, 4 for the year and 2 for each other field, make a 14-character
        ''' string whose text order matches chronological order. StringToDate reads exactly those
        ''' positions back.
        ''' </summary>
        Friend Function DateToString(d As DateTime) As String
            Return d.Year.ToString("D04") & d.Month.ToString("D02") & d.Day.ToString("D02") & d.Hour.ToString("D02") & d.Minute.ToString("D02") & d.Second.ToString("D02")
        End Function

        ''' <summary>
        ''' Expects at least 14 digits in DateToString's layout; anything below seconds was never
        ''' stored, so a round trip truncates to whole seconds.
        ''' </summary>
        Friend Function StringToDate(s As String) As DateTime
            Return New DateTime(Integer.Parse(s.Substring(0, 4)), Integer.Parse(s.Substring(4, 2)), Integer.Parse(s.Substring(6, 2)), Integer.Parse(s.Substring(8, 2)), Integer.Parse(s.Substring(10, 2)), Integer.Parse(s.Substring(12, 2)))
        End Function

        ''' <summary>
        ''' Prefix test returning a boxed Boolean; the length check first stops Substring from
        ''' throwing when subString is longer.
        ''' </summary>
        Friend Function IsSubstring(ByRef mainString As String, ByRef subString As String) As Object
            If mainString.Length >= subString.Length AndAlso mainString.Substring(0, subString.Length) = subString Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Assumes little-endian byte order from BitConverter, where bytes(3) is the top byte,
        ''' taken as alpha. For example &amp;H80FF0000 gives A=&amp;H80, R=&amp;HFF, G=0, B=0.
        ''' </summary>
        Friend Function Integer2Colour(i As Integer) As Color
            Dim bytes As Byte() = BitConverter.GetBytes(i)
            Return Color.FromArgb(bytes(3), bytes(2), bytes(1), bytes(0))
        End Function

        ''' <summary>
        ''' Inverse of Integer2Colour: shifts bind tighter than Or, so each channel lands in its own
        ''' byte. An alpha of 128 or more sets bit 31, so opaque white (255,255,255,255) becomes -1.
        ''' </summary>
        Friend Function Colour2Integer(c As Color) As Integer
            Return CInt(c.A) << 24 Or CInt(c.R) << 16 Or CInt(c.G) << 8 Or CInt(c.B)
        End Function

        ''' <summary>
        ''' Produces "Last, First (year-MM-dd)". The month and day are padded to two digits; the
        ''' year is not padded.
        ''' </summary>
        Friend Function GetPatientNameString(ByRef fn As String, ByRef ln As String, ByRef dob As DateTime) As String
            Return ln & ", " & fn & " (" & dob.Year.ToString & "-" & dob.Month.ToString("D2") & "-" & dob.Day.ToString("D2") & ")"
        End Function

        ''' <summary>
        ''' Same date text as the patient name suffix, without the parentheses.
        ''' </summary>
        Friend Function GetSessionNameString(d As DateTime) As String
            Return d.Year.ToString & "-" & d.Month.ToString("D2") & "-" & d.Day.ToString("D2")
        End Function

        Friend Class StringENFEntry
            Public MyString As String
            Public Sub New()
                MyString = ""
            End Sub

        End Class

        Friend Class FPENFEntry
            Public MyString As String
            Public Sub New(s As String)
                MyString = s
            End Sub
        End Class

        ''' <summary>
        ''' Every Mark stores milliseconds since construction, not since the previous mark. Marks at
        ''' 120 ms and 300 ms are listed as 120ms and 300ms, in the order they were added.
        ''' </summary>
        Friend Class ClockTimer
            Dim MyRefTime As DateTime
            Dim MyDesc As List(Of String)
            Dim MyTimes As List(Of Double)
            Public Sub New()
                MyDesc = New List(Of String)
                MyTimes = New List(Of Double)
                MyRefTime = Date.Now
            End Sub

            Public Sub Mark(desc As String)
                MyDesc.Add(desc)
                MyTimes.Add((DateTime.Now - MyRefTime).TotalMilliseconds)
            End Sub

            Public Sub ShowResults()
                Dim s As String = ""

                For i As Integer = 0 To MyTimes.Count - 1
                    s = s & MyDesc(i) & ": " & MyTimes(i).ToString & "ms" & vbNewLine
                Next
                MessageBox.Show(s)
            End Sub
        End Class

#Region "HTML Parser and writer (for the search results and pages) - strings for html"
        Friend Const HTML_START As String = "<html><body>"
        Friend Const HTML_END As String = "</body></html>"
        ''' <summary>
        ''' STYLE needs the style value, its quotes and "&gt;" appended; HREF already ends with the
        ''' opening double quote, so the caller appends the target and the closing quote.
        ''' </summary>
        Friend Const STYLE As String = "<span style="
        Friend Const HREF As String = "href="""
        Friend Const HLINK_END As String = "</a>"
        Friend Const SPACE As String = " "
        Friend Const STYLE_END As String = "</span>"
        ''' <summary>
        ''' Each STYLE_* constant opens a complete span and must be closed with STYLE_END.
        ''' </summary>
        Friend Const STYLE_ReturnType As String = "<span style='color:darkred;font-size:16;font-weight:bold'>"
        Friend Const STYLE_AndOr As String = "<span style='color:red;font-size:16'>"
        Friend Const STYLE_Brackets As String = "<span style='color:black;font-size:32'>"
        Friend Const STYLE_Time As String = "<span style='color:green;font-size:16'>"
        Friend Const STYLE_Variable As String = "<span style='color:blue;font-size:16'>"
        Friend Const STYLE_Value As String = "<span style='color:black;font-weight:bold;font-size:16'>"
        Friend Const STYLE_Selected As String = "<span style='background:yellow;mso-highlight:yellow'>"

#End Region

#Region "Datatypes and ENF search query Consts"
        'some combinations will have a ToolTip when they appear in the query
        'e.g. A ToolTip lists the possible tags for a condition AND Location IS <searchstring>
        'e.g. Search bar for SESSIONS or TRIALS

        Friend Const DefaultString As String = "Default"
        Friend Const DATATYPE_INTEGER As String = "Integer"
        Friend Const DATATYPE_STRING As String = "String"
        Friend Const DATATYPE_DOUBLE As String = "Double"
        Friend Const DATATYPE_STRINGARRAY As String = "StringArray"

        Friend Const TYPENAME_TEXT As String = "Text"
        Friend Const TYPENAME_NUMBER As String = "Number"
        Friend Const TYPENAME_DATETIME As String = "DateTime"
        Friend Const TYPENAME_TIMESERIES As String = "TimeSeries"

        Friend Const C3D_SEARCH_CREATIONTIME As String = "CREATIONTIME"
        Friend Const C3D_SEARCH_MODIFIEDTIME As String = "MODIFIEDTIME"
        Friend Const C3D_SEARCH_CROPPEDLENGTHSAMPLES As String = "CROPPEDLENGTHSAMPLES"
        Friend Const C3D_SEARCH_CROPPEDLENGTHSECONDS As String = "CROPPEDLENGTHSECONDS"

        ''' <summary>
        ''' Extensions include the leading dot, the same form Path.GetExtension returns.
        ''' </summary>
        Friend Const FILETYPE_MP As String = ".mp"
        Friend Const FILETYPE_ENF As String = ".enf"
        Friend Const FILETYPE_C3D As String = ".c3d"
        Friend Const FILETYPE_CSV As String = ".csv"
        Friend Const FILETYPE_VSK As String = ".vsk"
        Friend Const FILETYPE_ZIP As String = ".zip"
        Friend Const FILETYPE_X2D As String = ".x2d"
        Friend Const FILETYPE_X1D As String = ".x1d"
        Friend Const FILETYPE_AVI As String = ".avi"
        Friend Const FILETYPE_MPG As String = ".mpg"
        Friend Const FILETYPE_MPEG As String = ".mpeg"
        Friend Const FILETYPE_VAD As String = ".vad"
        Friend Const FILETYPE_TVD As String = ".tvd"
        Friend Const FILETYPE_PRF As String = ".prf"
        Friend Const FILETYPE_DAT As String = ".dat"
        Friend Const FILETYPE_RTF As String = ".rtf"
        Friend Const FILETYPE_XCP As String = ".xcp"
        Friend Const FILETYPE_SYSTEM As String = ".system"
        Friend Const FILETYPE_HISTORY As String = ".history"

        ''' <summary>
        ''' File-dialog filter in "description|pattern" form.
        ''' </summary>
        Friend Const FILEFILTER_ZIP As String = "Compressed Files|*.zip"

        Friend Const FUNCTYPE_MAX As String = "MAX"
        Friend Const FUNCTYPE_MIN As String = "MIN"
        Friend Const FUNCTYPE_AVG As String = "AVG"
        Friend Const FUNCTYPE_FIRST As String = "FIRST"
        Friend Const FUNCTYPE_ALL As String = "ALL"
        Friend Const FUNCTYPE_VALUE As String = "VALUE"

        'entry temptlate names
        Friend Const TextEntryName As String = "TextEntry"
        Friend Const NumberEntryName As String = "NumberEntry"
        Friend Const DateTimeEntryName As String = "DateTimeEntry"
        Friend Const TimeSeriesEntryName As String = "TimeSeriesEntry"

        'Search Scheme returntypes - used to group the pre-defined fields in the ENF Query
        'TRIAL is default
        Friend Const ST_Subject As String = "SUBJECTFILE" 'subject file with extension .mp or .vsk
        Friend Const ST_MarkerFile As String = "MARKERFILE" 'any measurements files with markers (c3d, enf)
        Friend Const ST_EclipseDB As String = "ECLIPSEDATABASE"


        'subfields
        Friend Const ST_Default As String = "DEFAULT"
        Friend Const ST_Filename As String = "FILENAME"
        Friend Const ST_Subjectname As String = "SUBJECTNAME"
        Friend Const ST_Archived As String = "ARCHIVED"


        ''' <summary>
        ''' Single character separating fields within one string value.
        ''' </summary>
        Friend Const FIELD_SEP_CHAR As Char = ";"c
#End Region

        'these will have tooltips when they appear in the query
        Friend Const OPERATOR_AND As String = "AND"
        Friend Const OPERATOR_OR As String = "OR"

        Friend Const BoolTrue As Boolean = True
        Friend Const BoolFalse As Boolean = False

        Friend Enum ESearchItemFormat
            WholeItemLink ' the whole string is a link
            ValueLink 'only the bit behind the ":" is a link
            SelectedItem 'used to indicate selection via format tags
            None
        End Enum

        Friend Sub SetHTMLDocAndLinks(ByRef TextBrowser As Windows.Forms.WebBrowser, ByRef evHandler As System.Windows.Forms.HtmlElementEventHandler, format As ESearchItemFormat)
            ' With no document loaded, nothing is done; otherwise the document is reopened with its
            ' own text, which drops earlier handlers, and each link found gets the click handler.
            If TextBrowser.Document IsNot Nothing Then
                Dim html As String = TextBrowser.DocumentText
                TextBrowser.Document.OpenNew(True).Write(html)
                For Each element As HtmlElement In TextBrowser.Document.Links
                    AddHandler element.Click, evHandler
                Next
            End If
        End Sub

        Friend Sub ClearSelection()
        End Sub

        Friend Const ValnebexXMLFileName As String = "Valnebex.XML"
        Friend Const PolygonHostAppName As String = "Polygon"
        Friend Const NexusHostAppName As String = "NEXUS"
        Friend Const NexusProcessName = "Nexus"
        Friend Const proCalcHostAppName As String = "proCalc"

        Friend Const NodeNameMetaDataKey As String = "NODENAME"
        Friend Const NodeFilesMetaDataKey As String = "NODEFILES"
        Friend Const NodeCreatedMetaDataKey As String = "NODECREATED"
        Friend Const NodeModifiedMetaDataKey As String = "NODEMODIFIED"
        Friend Const NodeDescriptionMetaDataKey As String = "DESCRIPTION"
        Friend Const NodeNotesMetaDataKey As String = "NOTES"

        Friend Const ST_Unknown As String = "UNKNOWN"
        Friend Const ST_Trial As String = "TRIAL"
        Friend Const ST_Session As String = "SESSION"
        Friend Const ST_Patient As String = "SUBJECT"
        Friend Const ST_CaptureDay As String = "CAPTURE_DAY"
        Friend Const ST_PatientClassification As String = "PATIENT_CLASSIFICATION"
        Friend Const ST_TopLevel As String = "TOP_LEVEL"
        Friend Const ST_Project As String = "PROJECT"
        Friend Const ST_Report As String = "REPORT"
        Friend Const ST_All As String = "ALL"
        Friend Const ST_Search As String = "SEARCH"
        Friend Const ST_SearchedData As String = "SEARCHEDDATA"

        ''' <summary>
        ''' Extension appended to a name to form a preferences file name.
        ''' </summary>
        Friend Const PrefsExtension As String = ".EclipsePreferences"
        Friend Const MarkedNodesFilename As String = "CurrentlyMarkedNodes.xml"

        ''' <summary>
        ''' Search scheme files live in SearchSchemeFolder under the application documents folder
        ''' and are named scheme name plus SearchSchemeExt.
        ''' </summary>
        Friend Const SearchSchemeFolder As String = "SearchSchemes"
        Friend Const SearchSchemeExt As String = ".SearchScheme"

        Friend CurrentBrowser As Browser
        Friend ActiveNode As EclipseNodeBaseClass

        Friend CurrentSearchResultNodes As New List(Of EclipseNodeSearchContainerViewModel)
        Friend ListOfKeysThatCanHaveSubjectName As String() = {"SUBJECT_MEASUREMENTS"}
        Friend MetaDataReadCount As Integer = 0
        Friend CurrentSearchNode As EclipseNodeBaseClass = Nothing
        Friend GoBackHistory As New List(Of String)
        Friend GoForwardsHistory As New List(Of String)

        ''' <summary>
        ''' Parallel arrays: ContextStrings(i) is drawn with ContextColours(i), and the empty
        ''' context maps to LightBlue.
        ''' </summary>
        Friend ContextStrings As String() = {"Left", "Right", ""}
        Friend ContextColours As Color() = {Colors.LightPink, Colors.LightGreen, Colors.LightBlue}
        Friend InvalidColour As Color = Colors.LightGray

        ''' <summary>
        ''' Positive infinity compares greater than every finite value, and
        ''' Double.IsPositiveInfinity tells it apart from a real measurement.
        ''' </summary>
        Friend Const InvalidSubjectMeasurementValue As Double = Double.PositiveInfinity

        Friend Const MenuItemPreferences As String = "Manage Databases..."
        Friend Const MenuItemAbout As String = "About..."

        Friend Const PreferencesString As String = "Preferences"

        ''' <summary>
        ''' Lazily created on first read and kept in a Static local, so every caller shares one
        ''' PreferencesViewModel.
        ''' </summary>
        Friend ReadOnly Property SharedPreferencesViewModel As PreferencesViewModel
            Get
                Static PrefsViewModel As PreferencesViewModel = Nothing
                If PrefsViewModel Is Nothing Then
                    PrefsViewModel = New PreferencesViewModel
                End If
                Return PrefsViewModel
            End Get
        End Property


        ''' <summary>
        ''' SubjectExtensionList and TrialExtensionList hold the dotted FILETYPE_ constants for the
        ''' two file groups.
        ''' </summary>
        Friend SubjectExtensionList As String() = {FILETYPE_MP, FILETYPE_VSK}
        Friend TrialExtensionList As String() = {FILETYPE_C3D, FILETYPE_X2D, FILETYPE_X1D, FILETYPE_VAD, FILETYPE_TVD}

        'dictionary of all image sources
        Friend ImageSources As New Dictionary(Of String, ImageSource)
        Friend UnknownImage As ImageSource

        ''' <summary>
        ''' Fixed ranking of six ST_ values ending with ST_All; code that walks search levels can
        ''' take them in array order.
        ''' </summary>
        Friend SearchOrder As String() = {ST_PatientClassification, ST_Patient, ST_Session, ST_Subject, ST_Trial, ST_All}

    End Module


End Namespace

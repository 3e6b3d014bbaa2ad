''' <summary>
''' Builds the browser's built-in configuration as four XML trees from VB XML literals the first
''' time the module is used: global settings, per-stereotype column layouts, column type definitions
''' and column base types. The trees refer to each other only through matching strings. A layout's
''' Column Type equals a Label in the column types, each column type's Type names a ColumnBaseType,
''' and metadata keys such as FP1 are matched by prefix against MetaDataCode entries.
''' GetDefaultValue searches the global settings tree to turn such a key into its default display
''' value. The four fields are Friend and not ReadOnly, so other code in the assembly can read or
''' replace them once the constructor has run.
''' </summary>
Module XMLDefaults
    ''' <summary>
    ''' Global settings tree. Its root attributes name extensions (".enf", ".c3d") that also appear
    ''' in its FileTypes list, and the stereotypes ECLIPSEDATABASE, UNKNOWN and TRIAL, which each
    ''' match a NodeType Stereotype. In this module only GetDefaultValue reads it.
    ''' </summary>
    Friend GlobalSettingsXML As XElement
    ''' <summary>
    ''' Column layout per node stereotype, one Columns element each. Each Column Type value matches
    ''' a Label in EclipseColumnDefaultTypes.
    ''' </summary>
    Friend DefaultColumnLayoutXML As XElement
    ''' <summary>
    ''' Column definitions: width, label, base type and, for metadata columns, the metadata key and
    ''' any allowed values.
    ''' </summary>
    Friend EclipseColumnDefaultTypes As XElement
    ''' <summary>
    ''' Column base types, found by Name from a column definition's Type. Each gives the cell
    ''' display type, editability flags and, for file-backed types, the values to read from the
    ''' file.
    ''' </summary>
    Friend EclipseColumnBaseTypes As XElement

    ''' <summary>
    ''' Module constructor. It runs once before any member of the module is first accessed, so the
    ''' four fields are filled before GetDefaultValue or any outside reader sees them.
    ''' </summary>
    Sub New()
        ' HierarchicalParents is a comma-separated list of allowed parent stereotypes. For
        ' example, TRIAL may sit under SESSION or SUBJECTFILE, and REPORT under SESSION or
        ' SUBJECT. ECLIPSEDATABASE, ARCHIVED and UNKNOWN have none. FileType Ext can hold several
        ' comma-separated extensions. ImageName refers to a FileImage Name, is empty for ".enf"
        ' and is absent for the last three types. The REPORT node's OpensInHostApplication value
        ' equals the single HostApplication Name. The ".c3d" Tag children map a tag string to a
        ' description, with the empty tag labelled Master.
        Dim globalSettings As XElement = <GlobalSettings MetaDataFileType=".enf" ProcessedFileType=".c3d" ToplevelType="ECLIPSEDATABASE" UnknownType="UNKNOWN" TrialNodeType="TRIAL">
                <NodeTypes>
                    <NodeType Type="Eclipse Database" Stereotype="ECLIPSEDATABASE" UserCanCreate="True" Image="proEclipse48" HasFolder="True" Colour="255 255 255"/>
                    <NodeType Type="Patient Classification" Stereotype="PATIENT_CLASSIFICATION" HierarchicalParents="ECLIPSEDATABASE" UserCanCreate="True" Image="PatientClassification24" Configurable="True" HasFolder="True" Colour="161 243 156"/>
                    <NodeType Type="Top Level" Stereotype="TOP_LEVEL" HierarchicalParents="ECLIPSEDATABASE" Image="TopLevel24" UserCanCreate="True" Configurable="True" HasFolder="True" Colour="161 243 156"/>
                    <NodeType Type="Patient" Stereotype="SUBJECT" HierarchicalParents="PATIENT_CLASSIFICATION" UserCanCreate="True" Image="Patient24" Configurable="True" HasFolder="True" Colour="243 227 156"/>
                    <NodeType Type="Project" Stereotype="PROJECT" HierarchicalParents="TOP_LEVEL" UserCanCreate="True" Image="EditDoc24" Configurable="True" HasFolder="True" Colour="243 227 156"/>
                    <NodeType Type="Session" Stereotype="SESSION" HierarchicalParents="SUBJECT,PROJECT" SortBy="NODECREATED" SortAscending="False" UserCanCreate="True" Image="Session24" Configurable="True" HasFolder="True" Colour="221 219 219"/>
                    <NodeType Type="Report" Stereotype="REPORT" HierarchicalParents="SESSION,SUBJECT" CanExpand="False" UserCanCreate="True" Image="Polygon24" Configurable="True" CanBeActiveNode="False" HasFolder="True" Colour="205 206 227" OpensInHostApplication="Polygon"/>
                    <NodeType Type="Subject" Stereotype="SUBJECTFILE" HierarchicalParents="SESSION" Image="SubjectSymbol12" Configurable="True" CanBeActiveNode="False" Colour="244 176 165"/>
                    <NodeType Type="Trial" Stereotype="TRIAL" HierarchicalParents="SESSION,SUBJECTFILE" SortBy="NODECREATED" AssociatedNodes="SUBJECTFILE" AssociatedMetadataKeys="SUBJECTS" Image="Trial12" Configurable="True" Colour="166 241 243"/>
                    <NodeType Type="Archived" Stereotype="ARCHIVED" UserCanCreate="False" HasFolder="False"/>
                    <NodeType Type="Unknown" Stereotype="UNKNOWN" CanBeActiveNode="False"/>
                </NodeTypes>
                <FileImages>
                    <FileImage Name="AVI" Image="MovieSymbol12"/>
                    <FileImage Name="X1D" Image="AnalogFileSymbol12"/>
                    <FileImage Name="X2D" Image="X2DSymbol12"/>
                    <FileImage Name="C3D" Image="C3DSymbol12" MultiImage="C3DVersion1_12"/>
                    <FileImage Name="CSV" Image="CSVSymbol12"/>
                    <FileImage Name="PG" Image="Polygon12"/>
                    <FileImage Name="VSK" Image="SubjectSymbol12"/>
                </FileImages>
                <FileTypes>
                    <FileType Type="Raw camera data" Ext=".x2d" NodeType="TRIAL" ImageName="X2D"/>
                    <FileType Type="Raw analog data" Ext=".x1d" NodeType="TRIAL" ImageName="X1D"/>
                    <FileType Type="Processed data" Ext=".c3d" NodeType="TRIAL" ImageName="C3D" ShowModifiedTime="True">
                        <Tag Tag="" Desc="Master"/>
                        <Tag Tag="1" Desc="Labelled"/>
                        <Tag Tag="2" Desc="Modelled"/>
                        <Tag Tag="3" Desc="Filtered"/>
                        <Tag Tag="4" Desc="Backup"/>
                    </FileType>
                    <FileType Type="CSV (ASCII Export) File" Ext=".csv" NodeType="TRIAL" ImageName="CSV"/>
                    <FileType Type="Raw analog data (Workstation)" Ext=".vad" NodeType="TRIAL" ImageName="X1D"/>
                    <FileType Type="Raw camera data (Workstation)" Ext=".tvd" NodeType="TRIAL" ImageName="X2D"/>
                    <FileType Type="Video file" Ext=".avi,.mpg,.mpeg" NodeType="TRIAL" ImageName="AVI"/>
                    <FileType Type="Subject File" Ext=".mp,.vsk" NodeType="SUBJECTFILE" ImageName="VSK" ShowModifiedTime="True"/>
                    <FileType Type="Eclipse metadata file" Ext=".enf" NodeType="TRIAL" ImageName=""/>
                    <FileType Type="Polygon report file" Ext=".prf,.rtf,.dat" NodeType="REPORT" ImageName="PG" ShowModifiedTime="True"/>
                    <FileType Type="Calibration File" Ext=".xcp" NodeType="TRIAL"/>
                    <FileType Type="Trial History File" Ext=".history" NodeType="TRIAL"/>
                    <FileType Type="Trial System File" Ext=".system" NodeType="TRIAL"/>
                </FileTypes>
                <MetaDataCodes>
                    <MetaDataCode KeyStartsWith="FP" InternalString="ECL_FPA" ExternalString="Auto" Default="True"/>
                    <MetaDataCode KeyStartsWith="FP" InternalString="ECL_FPI" ExternalString="Invalid"/>
                    <MetaDataCode KeyStartsWith="FP" InternalString="ECL_FPL" ExternalString="Left"/>
                    <MetaDataCode KeyStartsWith="FP" InternalString="ECL_FPR" ExternalString="Right"/>
                </MetaDataCodes>
                <HostApplications>
                    <HostApplication Name="Polygon" Executable="PAT.exe" Folder="Polygon" VersionNumberInFolder="True"/>
                </HostApplications>
            </GlobalSettings>
        ' The XElement copy constructor deep-copies the literal, so the field holds its own tree
        ' rather than the local one. The other three fields take their literals directly.
        GlobalSettingsXML = New XElement(globalSettings)

        ' Stereotype values here match NodeType stereotypes, apart from DEFAULT and SEARCH, which
        ' have no NodeType. No Columns entry exists for TOP_LEVEL, PROJECT, REPORT, SUBJECTFILE or
        ' TRIAL. Metadata columns are referred to by label. For example, "Description" resolves to
        ' the column type labelled Description, whose Type is "Metadata Free" and Key is
        ' DESCRIPTION. The SESSION layout includes FP1 and FP2 but not FP3.
        DefaultColumnLayoutXML = <EclipseColumnLayout>
                                     <Columns Stereotype="DEFAULT">
                                         <Column Type="Name"/>
                                         <Column Type="Files"/>
                                         <Column Type="Created"/>
                                         <Column Type="Modified"/>
                                     </Columns>
                                     <Columns Stereotype="PATIENT_CLASSIFICATION">
                                         <Column Type="Name"/>
                                         <Column Type="Description"/>
                                         <Column Type="Notes"/>
                                     </Columns>
                                     <Columns Stereotype="SUBJECT">
                                         <Column Type="Name"/>
                                         <Column Type="Files"/>
                                         <Column Type="Created"/>
                                         <Column Type="Modified"/>
                                         <Column Type="Description"/>
                                         <Column Type="Notes"/>
                                     </Columns>
                                     <Columns Stereotype="SESSION">
                                         <Column Type="Name"/>
                                         <Column Type="Files"/>
                                         <Column Type="Created"/>
                                         <Column Type="Modified"/>
                                         <Column Type="Quality"/>
                                         <Column Type="Description"/>
                                         <Column Type="Notes"/>
                                         <Column Type="FP1"/>
                                         <Column Type="FP2"/>
                                         <Column Type="Classification"/>
                                     </Columns>
                                     <Columns Stereotype="SEARCH">
                                         <Column Type="Name"/>
                                         <Column Type="Path"/>
                                     </Columns>
                                 </EclipseColumnLayout>

        ' Type must equal a ColumnBaseType Name: "Metadata Button" and "Metadata List" resolve to
        ' base types with HasFixedValues="True", and their MetaDataValue children give the allowed
        ' values in order. The FP button values Auto, Left, Right and Invalid are the same strings
        ' as the ExternalString values of the FP MetaDataCode entries. For example, key FP2 starts
        ' with "FP", so GetDefaultValue("FP2") yields "Auto", the first value listed here. FP3 is
        ' defined here but used by no layout.
        EclipseColumnDefaultTypes = <ColumnTypes>
                                        <ColumnType Width="150" Label="Name" Type="Name"/>
                                        <ColumnType Width="100" Label="Files" Type="Files"/>
                                        <ColumnType Width="120" Label="Created" Type="Created"/>
                                        <ColumnType Width="120" Label="Modified" Type="Modified"/>
                                        <ColumnType Width="80" Label="Quality" Type="Quality"/>
                                        <ColumnType Width="200" Label="Description" Type="Metadata Free" Key="DESCRIPTION"/>
                                        <ColumnType Width="150" Label="Notes" Type="Metadata Free" Key="NOTES"/>
                                        <ColumnType Width="200" Label="Path" Type="Path"/>
                                        <ColumnType Width="50" Label="FP1" Description="Force Plate 1" Type="Metadata Button" Key="FP1">
                                            <MetaDataValue Colour="255 255 255 255" Value="Auto"/>
                                            <MetaDataValue Colour="255 255 0 0" Value="Left"/>
                                            <MetaDataValue Colour="255 0 255 0" Value="Right"/>
                                            <MetaDataValue Colour="255 128 128 128" Value="Invalid"/>
                                        </ColumnType>
                                        <ColumnType Width="50" Label="FP2" Description="Force Plate 2" Type="Metadata Button" Key="FP2">
                                            <MetaDataValue Colour="255 255 255 255" Value="Auto"/>
                                            <MetaDataValue Colour="255 255 0 0" Value="Left"/>
                                            <MetaDataValue Colour="255 0 255 0" Value="Right"/>
                                            <MetaDataValue Colour="255 128 128 128" Value="Invalid"/>
                                        </ColumnType>
                                        <ColumnType Width="50" Label="FP3" Description="Force Plate 3" Type="Metadata Button" Key="FP3">
                                            <MetaDataValue Colour="255 255 255 255" Value="Auto"/>
                                            <MetaDataValue Colour="255 255 0 0" Value="Left"/>
                                            <MetaDataValue Colour="255 0 255 0" Value="Right"/>
                                            <MetaDataValue Colour="255 128 128 128" Value="Invalid"/>
                                        </ColumnType>
                                        <ColumnType Width="100" Label="Classification" Description="Classification of trial" Type="Metadata List" Key="STAGES">
                                            <MetaDataValue Value="Good Left"/>
                                            <MetaDataValue Value="Good Right"/>
                                            <MetaDataValue Value="Good Both"/>
                                            <MetaDataValue Value="DO NOT USE"/>
                                        </ColumnType>
                                    </ColumnTypes>

        ' Only Name and Files carry Editable="False". Every non-metadata base type carries
        ' Customizable="False". The Key values NODENAME, NODEFILES, NODECREATED and NODEMODIFIED
        ' name built-in node properties, and NODECREATED is also the SortBy value of the SESSION
        ' and TRIAL node types. The two file-backed base types select their file by FileExtension.
        ' The ".c3d" static values are addressed by GROUP and PARAMETER, while the ".vsk" ones use
        ' CATEGORY, PARAMNAME, PARAMVALUE and VALUENAME. Each entry's TYPE is one of Double,
        ' Integer, String or StringArray.
        EclipseColumnBaseTypes = <ColumnBaseTypes>
                                     <ColumnBaseType Editable="False" Customizable="False" Name="Name" Description="The name of the Eclipse node" DisplayType="CELLTYPE_Filename" Key="NODENAME"/>
                                     <ColumnBaseType Editable="False" Customizable="False" Name="Files" Description="The files associated with the node" DisplayType="CELLTYPE_Files" Key="NODEFILES"/>
                                     <ColumnBaseType Customizable="False" Name="Created" Description="The creation date/time of the node" DisplayType="CELLTYPE_Created" Key="NODECREATED"/>
                                     <ColumnBaseType Customizable="False" Name="Modified" Description="The last date/time the node was modified" DisplayType="CELLTYPE_Modified" Key="NODEMODIFIED"/>
                                     <ColumnBaseType Customizable="False" Name="Quality" Description="Displays the Trial Quality from the latest processing in Nexus" DisplayType="CELLTYPE_ThreeColumns"/>
                                     <ColumnBaseType Customizable="False" Name="Path" Description="The path to the node" DisplayType="CELLTYPE_Path"/>
                                     <ColumnBaseType Customizable="False" Name="SEARCHEDDATA" Description="" DisplayType="CELLTYPE_SearchedData"/>
                                     <ColumnBaseType Customizable="False" Name="MarkedNodePath" Description="" DisplayType="CELLTYPE_MarkedNodeFilepath"/>
                                     <ColumnBaseType Name="Metadata Display" Description="Metadata that cannot be edited" DisplayType="CELLTYPE_MetaData"/>
                                     <ColumnBaseType Name="Metadata Free" Description="Freely editable text metadata" DisplayType="CELLTYPE_MetaData"/>
                                     <ColumnBaseType Name="Metadata List" Description="Metadata selected from a list of allowed values" DisplayType="CELLTYPE_MetaDataValues" HasFixedValues="True"/>
                                     <ColumnBaseType Name="Metadata Button" Description="Metadata selected by clicking a button that cycles through allowed values" DisplayType="CELLTYPE_CycleData" HasFixedValues="True"/>
                                     <ColumnBaseType Name="Metadata checkbox" Description="Metadata which is either TRUE or FALSE, displayed as a checkbox" DisplayType="CELLTYPE_CheckBox"/>
                                     <ColumnBaseType FileExtension=".c3d" Name="C3D File Info" Description="Information read from the C3D file" DisplayType="CELLTYPE_StaticData">
                                         <StaticValue NAME="CaptureRate" GROUP="TRIAL" PARAMETER="CAMERA_RATE" TYPE="Double"/>
                                         <StaticValue NAME="FirstFrame" GROUP="TRIAL" PARAMETER="ACTUAL_START_FIELD" TYPE="Integer"/>
                                         <StaticValue NAME="LastFrame" GROUP="TRIAL" PARAMETER="ACTUAL_END_FIELD" TYPE="Integer"/>
                                         <StaticValue NAME="SubjectCount" GROUP="SUBJECTS" PARAMETER="USED" TYPE="Integer"/>
                                         <StaticValue NAME="SubjectNames" GROUP="SUBJECTS" PARAMETER="NAMES" TYPE="StringArray"/>
                                         <StaticValue NAME="MarkerSets" GROUP="SUBJECTS" PARAMETER="MARKER_SETS" TYPE="StringArray"/>
                                         <StaticValue NAME="TrajectoryCount" GROUP="POINT" PARAMETER="USED" TYPE="Integer"/>
                                         <StaticValue NAME="TrialLengthInFrames" GROUP="POINT" PARAMETER="FRAMES" TYPE="Integer"/>
                                         <StaticValue NAME="TrialLabels" GROUP="POINT" PARAMETER="LABELS" TYPE="StringArray"/>
                                         <StaticValue NAME="TrialAngles" GROUP="POINT" PARAMETER="ANGLES" TYPE="StringArray"/>
                                         <StaticValue NAME="TrialForces" GROUP="POINT" PARAMETER="FORCES" TYPE="StringArray"/>
                                         <StaticValue NAME="TrialMoments" GROUP="POINT" PARAMETER="MOMENTS" TYPE="StringArray"/>
                                         <StaticValue NAME="TrialPowers" GROUP="POINT" PARAMETER="POWERS" TYPE="StringArray"/>
                                         <StaticValue NAME="AnalogRate" GROUP="ANALOG" PARAMETER="RATE" TYPE="Double"/>
                                         <StaticValue NAME="AnalogChannelCount" GROUP="ANALOG" PARAMETER="USED" TYPE="Integer"/>
                                         <StaticValue NAME="AnalogLabels" GROUP="ANALOG" PARAMETER="LABELS" TYPE="StringArray"/>
                                         <StaticValue NAME="ForcePlateCount" GROUP="FORCE_PLATFORM" PARAMETER="USED" TYPE="Integer"/>
                                         <StaticValue NAME="EventCount" GROUP="EVENT" PARAMETER="USED" TYPE="Integer"/>
                                         <StaticValue NAME="EventContexts" GROUP="EVENT" PARAMETER="CONTEXTS" TYPE="StringArray"/>
                                         <StaticValue NAME="EventLabels" GROUP="EVENT" PARAMETER="LABELS" TYPE="StringArray"/>
                                         <StaticValue NAME="Manufacturer" GROUP="MANUFACTURER" PARAMETER="COMPANY" TYPE="String"/>
                                         <StaticValue NAME="Software" GROUP="MANUFACTURER" PARAMETER="SOFTWARE" TYPE="String"/>
                                         <StaticValue NAME="SoftwareVersion" GROUP="MANUFACTURER" PARAMETER="VERSION_LABEL" TYPE="String"/>
                                     </ColumnBaseType>
                                     <ColumnBaseType FileExtension=".vsk" Name="Subject Info" Description="Information read from the subject file" DisplayType="CELLTYPE_StaticData">
                                         <StaticValue NAME="Body Mass" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="Bodymass" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Height" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="Height" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Inter ASIS Distance" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="InterAsisDistance" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Left Leg Length" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="LeftLegLength" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Left ASIS-Troch Distance" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="LeftAsisTrocanterDistance" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Left Knee Width" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="LeftKneeWidth" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Left Ankle Width" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="LeftAnkleWidth" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Left Sole Delta" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="LeftSoleDelta" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Left Tibial Torsion" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="LeftTibialTorsion" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Left Thigh Rotation" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="LeftThighRotation" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Left Shank Rotation" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="LeftShankRotation" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Right Leg Length" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="RightLegLength" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Right ASIS-Troch Distance" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="RightAsisTrocanterDistance" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Right Knee Width" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="RightKneeWidth" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Right Ankle Width" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="RightAnkleWidth" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Right Sole Delta" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="RightSoleDelta" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Right Tibial Torsion" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="RightTibialTorsion" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Right Thigh Rotation" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="RightThighRotation" VALUENAME="VALUE" TYPE="Double"/>
                                         <StaticValue NAME="Right Shank Rotation" CATEGORY="StaticParameter" PARAMNAME="NAME" PARAMVALUE="RightShankRotation" VALUENAME="VALUE" TYPE="Double"/>
                                     </ColumnBaseType>
                                 </ColumnBaseTypes>
    End Sub

    ''' <summary>
    ''' Returns the ExternalString of the default MetaDataCode whose KeyStartsWith is a prefix of
    ''' key, or an empty string if there is none. With the shipped settings, any key starting with
    ''' "FP" gives "Auto" and every other key gives "".
    ''' </summary>
    Friend Function GetDefaultValue(key As String) As String
        ' The ... axis finds MetaDataCode elements at any depth, and .@ reads attributes as
        ' strings. An element without Default yields Nothing, which never equals "True", so only
        ' flagged entries pass. StartsWith is case-sensitive, so "fp1" matches nothing. A Nothing
        ' key raises an exception once the query is enumerated, and an empty key matches nothing.
        ' Every MetaDataCode shown has a KeyStartsWith, so the StartsWith argument is never
        ' Nothing here.
        Dim items = From p In GlobalSettingsXML...<MetaDataCode> _
                    Where key.StartsWith(p.@KeyStartsWith) AndAlso p.@Default = "True" _
                    Select (p)
        ' The query is lazy: Count runs it once here, and items(0) below runs it again from the
        ' start.
        If items.Count >= 1 Then
            ' If several default entries match the key, the first in document order wins. For key
            ' "FP1", only the ECL_FPA entry is both a prefix match and a default, so the result is
            ' "Auto".
            GetDefaultValue = items(0).@ExternalString
        Else
            ' Reached when no default entry's prefix matches the key, for example "STAGES" or
            ' "NOTES".
            GetDefaultValue = ""
        End If
    End Function
End Module

''' <summary>
''' Members are shared and Friend, so the whole assembly reads one copy of these definitions.
''' </summary>
Module XMLDefaultsSearch
    '###################################################################################################################################################################
    '###################################################################################################################################################################
    'Summary: stores the available search criteria available in the software
    '###################################################################################################################################################################
    '###################################################################################################################################################################
    Friend Enum EComparisons
        ''' <summary>
        ''' Members are numbered 0 to 12 in declaration order. Which members apply to a value type
        ''' is set by the arrays below and by the COMP lists, not by the enum.
        ''' </summary>
        GreaterThan
        ''' <summary>
        ''' Value 1. Its name is spelled exactly as it appears in the Number and TimeSeries COMP
        ''' strings. Those lists follow the enum order from GreaterThan to NotEqual, so for those
        ''' two types a member's value equals its index in the COMP list. GreaterThanOrEqual is
        ''' value 1 and COMP entry 1, paired with SHOW entry 1, "&gt;=". Renaming the member would
        ''' leave that COMP text naming nothing in the enum.
        ''' </summary>
        GreaterThanOrEqual
        ''' <summary>
        ''' Value 2, and entry 2 of the Number and TimeSeries COMP lists. Its SHOW entry 2 is
        ''' written "&amp;lt;" in the literal and reads as "&lt;" once parsed. In NumberComparisons
        ''' it sits at index 4, after Equal, NotEqual, GreaterThan and GreaterThanOrEqual. An index
        ''' taken from that array therefore does not line up with the COMP or SHOW lists for this
        ''' member.
        ''' </summary>
        LessThan
        ''' <summary>
        ''' Value 3, displayed as "&lt;=" through the SHOW entry "&amp;lt;=". It is the last of the
        ''' four ordering operators. None of values 0 to 3 appears in StringComparisons, in
        ''' DateComparisons, or in the Text and DateTime COMP lists, so these four are listed only
        ''' for Number and TimeSeries.
        ''' </summary>
        LessThanOrEqual
        ''' <summary>
        ''' Value 4, shown as "=". Equal and NotEqual are the only members held by both
        ''' NumberComparisons and StringComparisons, and Equal leads both arrays at index 0. In the
        ''' Number and TimeSeries COMP lists it is entry 4, matching its value. The Text COMP list
        ''' leaves it out, so the set of text operators differs depending on which of the two
        ''' sources is read.
        ''' </summary>
        Equal
        ''' <summary>
        ''' Value 5, the last number operator and the last entry of the Number and TimeSeries COMP
        ''' and SHOW lists. It stands at index 1 in both NumberComparisons and StringComparisons,
        ''' directly after Equal. Inserting a member anywhere before this one would shift every
        ''' later value by one, including the text and date members that follow.
        ''' </summary>
        NotEqual
        ''' <summary>
        ''' Value 6, the first of the three text-only operators, which take values 6 to 8. Each of
        ''' them belongs to StringComparisons and to the Text COMP list, and to no number or date
        ''' list. In the Text COMP list a member's index is its value minus 6. Contains is therefore
        ''' entry 0 and pairs with SHOW entry 0, "contains"; in StringComparisons it is at index 2.
        ''' </summary>
        Contains
        ''' <summary>
        ''' Value 7, entry 1 of the Text COMP list (7 minus 6), labelled "begins with" by SHOW entry
        ''' 1, and index 3 in StringComparisons. The items declaring TYPE="Text" carry the same type
        ''' name as the Text entry whose COMP list holds this member. These include the trial name,
        ''' description and notes in Node Information and the Software Version item in C3D File
        ''' Information.
        ''' </summary>
        BeginsWith
        ''' <summary>
        ''' Value 8, the last text operator. It is entry 2 of the Text COMP list, shown as "ends
        ''' with", and the final element of StringComparisons at index 4. A member added between
        ''' this one and OnDate would raise all four date values by one, breaking the value-minus-9
        ''' match with the DateTime COMP list.
        ''' </summary>
        EndsWith
        ''' <summary>
        ''' The four date members make up the whole of DateComparisons and of the DateTime COMP
        ''' list, and appear in no number or text list.
        ''' </summary>
        OnDate
        ''' <summary>
        ''' Value 10. The date members run from 9 to 12, and the DateTime COMP list names them in
        ''' enum order, so a date member's COMP and SHOW index is its value minus 9. AfterDate is
        ''' therefore entry 1 and reads "newer than".
        ''' </summary>
        AfterDate
        ''' <summary>
        ''' Value 11, COMP and SHOW entry 2 of the DateTime type, displayed as "older than". It is
        ''' also index 2 of DateComparisons, since that array lists the date members in the same
        ''' order as the COMP string. AfterDate and BeforeDate are each other's counterpart, as are
        ''' OnDate and NotOnDate.
        ''' </summary>
        BeforeDate
        ''' <summary>
        ''' Value 12, the highest member, so valid EComparisons values span 0 to 12 and a member
        ''' added after it would take 13. It is the final entry of both DateComparisons and the
        ''' DateTime COMP list. Its SHOW label is "not from date", the negation of the OnDate label
        ''' "from date".
        ''' </summary>
        NotOnDate
    End Enum
    ''' <summary>
    ''' The arrays order their operators independently of the COMP lists in SearchableItemCodes.
    ''' Number starts with GreaterThan there and with Equal here.
    ''' </summary>
    Friend NumberComparisons As EComparisons() = New EComparisons() {EComparisons.Equal, EComparisons.NotEqual, EComparisons.GreaterThan,
                                                                     EComparisons.GreaterThanOrEqual, EComparisons.LessThan, EComparisons.LessThanOrEqual}
    ''' <summary>
    ''' This list includes Equal and NotEqual, which the Text type's COMP list in
    ''' SearchableItemCodes does not.
    ''' </summary>
    Friend StringComparisons As EComparisons() = New EComparisons() {EComparisons.Equal, EComparisons.NotEqual, EComparisons.Contains,
                                                                     EComparisons.BeginsWith, EComparisons.EndsWith}
    ''' <summary>
    ''' Unlike NumberComparisons and StringComparisons, this array keeps exactly the order and
    ''' contents of its matching COMP list. For each index i from 0 to 3, the entry here, COMP entry
    ''' i and SHOW entry i all refer to the same operator; index 2, for instance, is BeforeDate,
    ''' COMP "BeforeDate" and SHOW "older than". The items declaring TYPE="DateTime" are TRDA in
    ''' Node Information and CRTI and MOTI in C3D File Information, where CRTI and MOTI set their
    ''' own TYPE in place of the group's Number.
    ''' </summary>
    Friend DateComparisons As EComparisons() = New EComparisons() {EComparisons.OnDate, EComparisons.AfterDate, EComparisons.BeforeDate,
                                                                     EComparisons.NotOnDate}
#Region "CycleDataDefinitions"
    ''' <summary>
    ''' Function codes MAX, MIN and AVG appear under both ReturnFunction and CycleFunction, so the
    ''' element name, not Function, tells the two kinds apart.
    ''' </summary>
    Friend XMLCycleDefinitions As XElement = <CycleDefinitions>
                                                 <Event Name="None" Context="" Type="None"/>
                                                 <Event Name="Left Foot Strike" Context="Left" Label="Foot Strike" OldName="LeftFootContact"/>
                                                 <Event Name="Left Foot Off" Context="Left" Label="Foot Off" OldName="LeftFootOff"/>
                                                 <Event Name="Left General" Context="Left" Label="Event" OldName="LeftGeneral"/>
                                                 <Event Name="Right Foot Strike" Context="Right" Label="Foot Strike" OldName="RightFootContact"/>
                                                 <Event Name="Right Foot Off" Context="Right" Label="Foot Off" OldName="RightFootOff"/>
                                                 <Event Name="Right General" Context="Right" Label="Event" OldName="RightGeneral"/>
                                                 <Event Name="General Foot Strike" Context="General" Label="Foot Strike" OldName="GeneralFootContact"/>
                                                 <Event Name="General Foot Off" Context="General" Label="Foot Off" OldName="GeneralFootOff"/>
                                                 <Event Name="General General" Context="General" Label="Event" OldName="GeneralGeneral"/>
                                                 <ReturnFunction Name="Maximum" Function="MAX"/>
                                                 <ReturnFunction Name="Minimum" Function="MIN"/>
                                                 <ReturnFunction Name="Average" Function="AVG"/>
                                                 <ReturnFunction Name="First value" Function="FIRST"/>
                                                 <CycleFunction Name="All Values" Function="ALL" EventCount="0"/>
                                                 <CycleFunction Name="Value at" Function="VALUE" EventCount="1"/>
                                                 <CycleFunction Name="Maximum between" Function="MAX" EventCount="2"/>
                                                 <CycleFunction Name="Minimum between" Function="MIN" EventCount="2"/>
                                                 <CycleFunction Name="Average between" Function="AVG" EventCount="2"/>
                                             </CycleDefinitions>
#End Region
    ''' <summary>
    ''' Assigned in Sub New rather than at declaration, so it is filled when the module initializes.
    ''' </summary>
    Friend SearchableItemCodes As XElement
    ''' <summary>
    ''' A module's Sub New acts as its shared constructor, so this runs once, before the first use
    ''' of any member of XMLDefaultsSearch. SearchableItemCodes is Nothing only until then.
    ''' </summary>
    Sub New()
#Region "SearchableItemCodes"
        ' In each Type, COMP and SHOW are comma lists of equal length in the same order, so SHOW
        ' entry i labels COMP entry i. For Number, GreaterThan shows as ">" and NotEqual as "<>",
        ' because "&lt;" is the escaped "<" inside an XML literal.
        SearchableItemCodes = <SearchableItems>
                                  <Type NAME="Text" ENTRYNAME="TextEntry" COMP="Contains,BeginsWith,EndsWith" SHOW="contains,begins with,ends with"/>
                                  <Type NAME="Number" ENTRYNAME="NumberEntry" COMP="GreaterThan,GreaterThanOrEqual,LessThan,LessThanOrEqual,Equal,NotEqual"
                                      SHOW=">,>=,&lt;,&lt;=,=,&lt;>"/>
                                  <Type NAME="DateTime" ENTRYNAME="DateTimeEntry" COMP="OnDate,AfterDate,BeforeDate,NotOnDate" SHOW="from date,newer than,older than,not from date"/>
                                  <Type NAME="TimeSeries" ENTRYNAME="TimeSeriesEntry" COMP="GreaterThan,GreaterThanOrEqual,LessThan,LessThanOrEqual,Equal,NotEqual"
                                      SHOW=">,>=,&lt;,&lt;=,=,&lt;>"/>
                                  <Group ID="SUME" NAME="Subject Measurements" STEREOTYPE="SUBJECTFILE" FILETYPE=".mp" TYPE="Number">
                                      <Item ID="BOMA" NAME="Body Mass" TOKEN="$Bodymass" UNIT="kg"/>
                                      <Item ID="SUHE" NAME="Subject Height" TOKEN="$Height" UNIT="mm"/>
                                      <Item ID="INAS" NAME="Inter-ASIS distance" TOKEN="$InterAsisDistance" UNIT="mm"/>
                                      <Item ID="LELL" NAME="Left Leg Length" TOKEN="$LLegLength" UNIT="mm"/>
                                      <Item ID="RILL" NAME="Right Leg Length" TOKEN="$RLegLength" UNIT="mm"/>
                                      <Item ID="LEKW" NAME="Left Knee Width" TOKEN="$LKneeWidth" UNIT="mm"/>
                                      <Item ID="RIKW" NAME="Right Knee Width" TOKEN="$RKneeWidth" UNIT="mm"/>
                                      <Item ID="LEAW" NAME="Left Ankle Width" TOKEN="$LAnkleWidth" UNIT="mm"/>
                                      <Item ID="RIAW" NAME="Right Ankle Width" TOKEN="$RAnkleWidth" UNIT="mm"/>
                                      <Item ID="LETT" NAME="Left Tibial Torsion" TOKEN="$LTibialTorsion" UNIT="deg"/>
                                      <Item ID="RITT" NAME="Right Tibial Torsion" TOKEN="$RTibialTorsion" UNIT="deg"/>
                                      <Item ID="LETR" NAME="Left Thigh Rotation" TOKEN="$LThighRotation" UNIT="deg"/>
                                      <Item ID="RITR" NAME="Right Thigh Rotation" TOKEN="$RThighRotation" UNIT="deg"/>
                                      <Item ID="LESR" NAME="Left Shank Rotation" TOKEN="$LShankRotation" UNIT="deg"/>
                                      <Item ID="RISR" NAME="Right Shank Rotation" TOKEN="$RShankRotation" UNIT="deg"/>
                                  </Group>
                                  <Group ID="NOIN" NAME="Node Information" FILETYPE=".enf" STEREOTYPE="TRIAL">
                                      <Item ID="TRNA" NAME="Trial name" TYPE="Text" TOKEN="FILENAME"/>
                                      <Item ID="TRDA" NAME="Trial creation date" TYPE="DateTime" TOKEN="CREATIONDATEANDTIME"/>
                                      <Item ID="TRDE" NAME="Trial description" TYPE="Text" TOKEN="DESCRIPTION"/>
                                      <Item ID="TRNO" NAME="Trial notes" TYPE="Text" TOKEN="NOTES"/>
                                      <Item ID="SUNA" NAME="Subject name" STEREOTYPE="SUBJECTFILE" FILETYPE=".mp" TYPE="Text" TOKEN="SUBJECTNAME"/>
                                      <Item ID="SENA" NAME="Session name" STEREOTYPE="SESSION" TYPE="Text" TOKEN="FILENAME"/>
                                      <Item ID="PANO" NAME="Patient name" STEREOTYPE="SUBJECT" TYPE="Text" TOKEN="FILENAME"/>
                                      <Item ID="PACL" NAME="Patient classification name" STEREOTYPE="PATIENT_CLASSIFICATION" TYPE="Text" TOKEN="FILENAME"/>
                                      <Item ID="NICL" NAME="Trial Classification" TYPE="Text" TOKEN="STAGES"/>
                                      <Item ID="NIGE" NAME="Gender" STEREOTYPE="ALL" TYPE="Text" TOKEN="GENDER"/>
                                      <Item ID="NISI" NAME="Side" STEREOTYPE="ALL" TYPE="Text" TOKEN="SIDE"/>
                                      <Item ID="NIDI" NAME="Diagnosis" STEREOTYPE="ALL" TYPE="Text" TOKEN="DIAGNOSIS"/>
                                      <Item ID="NIIN" NAME="Injury" STEREOTYPE="ALL" TYPE="Text" TOKEN="INJURY"/>
                                      <Item ID="NIPA" NAME="Pathology" STEREOTYPE="ALL" TYPE="Text" TOKEN="PATHOLOGY"/>
                                      <Item ID="NIAC" NAME="Activity" STEREOTYPE="ALL" TYPE="Text" TOKEN="ACTIVITY"/>
                                      <%= vbLf & "            Node Information" & vbLf & "    " %>
                                  </Group>
                                  <Group ID="JOAN" NAME="Joint Angles" FILETYPE=".c3d" TYPE="TimeSeries" STEREOTYPE="TRIAL" UNIT="POINT:ANGLE_UNITS">
                                      <Item ID="PETIL" NAME="Left Pelvic Tilt Angle" TOKEN="LPelvisAngles" COMP="1"/>
                                      <Item ID="PEOBL" NAME="Left Pelvic Obliquity Angle" TOKEN="LPelvisAngles" COMP="2"/>
                                      <Item ID="PEROL" NAME="Left Pelvic Rotation Angle" TOKEN="LPelvisAngles" COMP="3"/>
                                      <Item ID="HIFLL" NAME="Left Hip Flex/Ext Angle" TOKEN="LHipAngles" COMP="1"/>
                                      <Item ID="HIABL" NAME="Left Hip Ab/Add Angle" TOKEN="LHipAngles" COMP="2"/>
                                      <Item ID="HIROL" NAME="Left Hip Rotation Angle" TOKEN="LHipAngles" COMP="3"/>
                                      <Item ID="KNFLL" NAME="Left Knee Flex/Ext Angle" TOKEN="LKneeAngles" COMP="1"/>
                                      <Item ID="KNVAL" NAME="Left Knee Valgus/Varus Angle" TOKEN="LKneeAngles" COMP="2"/>
                                      <Item ID="KNROL" NAME="Left Knee Rotation Angle" TOKEN="LKneeAngles" COMP="3"/>
                                      <Item ID="ANDOL" NAME="Left Ankle Dorsi/Plantar Angle" TOKEN="LAnkleAngles" COMP="1"/>
                                      <Item ID="ANROL" NAME="Left Ankle Rotation Angle" TOKEN="LAnkleAngles" COMP="2"/>
                                      <Item ID="FOPRL" NAME="Left Foot Progression Angle" TOKEN="LAnkleAngles" COMP="3"/>
                                      <Item ID="PETIR" NAME="Right Pelvic Tilt Angle" TOKEN="RPelvisAngles" COMP="1"/>
                                      <Item ID="PEOBR" NAME="Right Pelvic Obliquity Angle" TOKEN="RPelvisAngles" COMP="2"/>
                                      <Item ID="PEROR" NAME="Right Pelvic Rotation Angle" TOKEN="RPelvisAngles" COMP="3"/>
                                      <Item ID="HIFLR" NAME="Right Hip Flex/Ext Angle" TOKEN="RHipAngles" COMP="1"/>
                                      <Item ID="HIABR" NAME="Right Hip Ab/Add Angle" TOKEN="RHipAngles" COMP="2"/>
                                      <Item ID="HIROR" NAME="Right Hip Rotation Angle" TOKEN="RHipAngles" COMP="3"/>
                                      <Item ID="KNFLR" NAME="Right Knee Flex/Ext Angle" TOKEN="RKneeAngles" COMP="1"/>
                                      <Item ID="KNVAR" NAME="Right Knee Valgus/Varus Angle" TOKEN="RKneeAngles" COMP="2"/>
                                      <Item ID="KNROR" NAME="Right Knee Rotation Angle" TOKEN="RKneeAngles" COMP="3"/>
                                      <Item ID="ANDOR" NAME="Right Ankle Dorsi/Plantar Angle" TOKEN="RAnkleAngles" COMP="1"/>
                                      <Item ID="ANROR" NAME="Right Ankle Rotation Angle" TOKEN="RAnkleAngles" COMP="2"/>
                                      <Item ID="FOPRR" NAME="Right Foot Progression Angle" TOKEN="RAnkleAngles" COMP="3"/>
                                  </Group>
                                  <Group ID="JOMO" NAME="Joint Moments" FILETYPE=".c3d" TYPE="TimeSeries" STEREOTYPE="TRIAL" UNIT="POINT:MOMENT_UNITS">
                                      <Item ID="HIFLL" NAME="Left Hip Flex/Ext Moment" TOKEN="LHipMoment" COMP="1"/>
                                      <Item ID="HIABL" NAME="Left Hip Ab/Add Moment" TOKEN="LHipMoment" COMP="2"/>
                                      <Item ID="HIROL" NAME="Left Hip Rotation Moment" TOKEN="LHipMoment" COMP="3"/>
                                      <Item ID="KNFLL" NAME="Left Knee Flex/Ext Moment" TOKEN="LKneeMoment" COMP="1"/>
                                      <Item ID="KNVAL" NAME="Left Knee Valgus/Varus Moment" TOKEN="LKneeMoment" COMP="2"/>
                                      <Item ID="KNROL" NAME="Left Knee Rotation Moment" TOKEN="LKneeMoment" COMP="3"/>
                                      <Item ID="ANDOL" NAME="Left Ankle Dorsi/Plantar Moment" TOKEN="LAnkleMoment" COMP="1"/>
                                      <Item ID="ANABL" NAME="Left Ankle Ab/Add Moment" TOKEN="LAnkleMoment" COMP="2"/>
                                      <Item ID="ANROL" NAME="Left Ankle Rotation Moment" TOKEN="LAnkleMoment" COMP="3"/>
                                      <Item ID="HIFLR" NAME="Right Hip Flex/Ext Moment" TOKEN="RHipMoment" COMP="1"/>
                                      <Item ID="HIABR" NAME="Right Hip Ab/Add Moment" TOKEN="RHipMoment" COMP="2"/>
                                      <Item ID="HIROR" NAME="Right Hip Rotation Moment" TOKEN="RHipMoment" COMP="3"/>
                                      <Item ID="KNFLR" NAME="Right Knee Flex/Ext Moment" TOKEN="RKneeMoment" COMP="1"/>
                                      <Item ID="KNVAR" NAME="Right Knee Valgus/Varus Moment" TOKEN="RKneeMoment" COMP="2"/>
                                      <Item ID="KNROR" NAME="Right Knee Rotation Moment" TOKEN="RKneeMoment" COMP="3"/>
                                      <Item ID="ANDOR" NAME="Right Ankle Dorsi/Plantar Moment" TOKEN="RAnkleMoment" COMP="1"/>
                                      <Item ID="ANABR" NAME="Right Ankle Ab/Add Moment" TOKEN="RAnkleMoment" COMP="2"/>
                                      <Item ID="ANROR" NAME="Right Ankle Rotation Moment" TOKEN="RAnkleMoment" COMP="3"/>
                                  </Group>
                                  <Group ID="TRIN" NAME="C3D File Information" FILETYPE=".c3d" TYPE="Number" STEREOTYPE="TRIAL">
                                      <Item ID="CRTI" NAME="Creation time" TOKEN="CREATIONTIME" TYPE="DateTime"/>
                                      <Item ID="MOTI" NAME="Last modified time" TOKEN="MODIFIEDTIME" TYPE="DateTime"/>
                                      <Item ID="TRLE" NAME="Cropped Trial Length (Samples)" TOKEN="CROPPEDLENGTHSAMPLES" UNIT="Samples"/>
                                      <Item ID="TRLS" NAME="Cropped Trial Length (Seconds)" TOKEN="CROPPEDLENGTHSECONDS" UNIT="s"/>
                                      <Item ID="CARA" NAME="Camera Rate (Hz)" TOKEN="TRIAL:CAMERA_RATE" UNIT="Hz"/>
                                      <Item ID="ANRA" NAME="Analog Rate (Hz)" TOKEN="ANALOG:RATE" UNIT="Hz"/>
                                      <Item ID="ANCO" NAME="Number of analog channels" TOKEN="ANALOG:USED"/>
                                      <Item ID="SUCO" NAME="Number of subjects" TOKEN="SUBJECTS:USED"/>
                                      <Item ID="SOWE" NAME="Software Version" TOKEN="MANUFACTURER:VERSION_LABEL" TYPE="Text"/>
                                      <%= vbLf & "            Trial Information" & vbLf & "        " %>
                                  </Group>
                              </SearchableItems>
#End Region
    End Sub
End Module

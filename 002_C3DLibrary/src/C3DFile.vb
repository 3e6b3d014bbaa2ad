' Loads a C3D motion-capture file into memory, exposes its header values, parameter groups and
' higher-level collections, and writes the file back out. The constructor reads the whole file
' into MyC3DData and takes the word and float format from the parameter header. It then decodes
' the 512-byte header and walks the parameter section, building C3D_GROUP and C3D_PARAM records
' that share name, description and lock handling through C3D_BASE. Subjects, contexts, events,
' trajectories, analog channels, analysis parameters and force plates are built from those records
' through GetParameterValue, which marks every parameter it touches as read. Save refreshes a few
' parameters, measures the parameter section in memory, then writes the header, parameters and
' frame data in 512-byte blocks. SaveAsXML emits the collections plus only those parameters that
' were never read.
Imports System.IO
Imports System.Text

''' <summary>
''' Represents a c3d file and provides an interface for working with its data.
''' </summary>
''' <remarks></remarks>
Public Class C3DFile

    ''' <summary>
    ''' Represents an individual data item.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerDisplay("Name = {MyName} ID = {MyID}")> _
    Private Class C3D_GROUP
        Inherits C3D_BASE
        ''' <summary>
        ''' Group ID as a positive number; on disk a group's ID byte is stored as 256 minus the ID,
        ''' which is how the loader tells group records from parameter records.
        ''' </summary>
        Protected MyID As Byte
        ''' <summary>
        ''' Parameters of this group; the loading constructor sizes and fills this array after every
        ''' record is read, and Save writes them directly after the group's own record.
        ''' </summary>
        Public MyC3DParams() As C3D_PARAM = New C3D_PARAM() {}

        ''' <summary>
        ''' Attempts to construct a C3D_GROUP object from the given index and data.
        ''' </summary>
        ''' <param name="index"></param>
        ''' <param name="data"></param>
        ''' <remarks></remarks>
        Public Sub New(ByRef index As Integer, ByRef data As Byte(), file As C3DFile)
            ' Record layout read here: name length (a byte above 128 means a locked name whose
            ' length is stored as 256 minus it), negated ID, name bytes, a 2-byte offset to the
            ' next record, then description length and text. A length byte of 251 gives a locked
            ' five-byte name, and an ID byte of 255 gives ID 1.
            Dim nLength As Byte = data(index)
            If nLength > 128 Then
                nLength = (256 - nLength)
                MyIsLocked = True
            End If
            MyID = (256 - data(index + 1))
            MyName = GetEncodedString(data, index + 2, nLength)
            ' Moves index past the length byte, ID byte and name so it points at the offset word.
            index += nLength + 2

            ' Read through the file so the offset decodes big-endian in MIPS files.
            Dim nsize As UInt16 = file.ToUInt16(data, index)
            nLength = data(index + 2)
            MyDescription = GetEncodedString(data, index + 3, nLength)
            ' The offset counts from the offset word itself, so this lands on the next record; the
            ' caller's loop depends on this ByRef advance.
            index += nsize
        End Sub

        ''' <summary>
        ''' Builds an empty, unlocked group for SetParameterValue when a value names a group the
        ''' file does not have yet.
        ''' </summary>
        Public Sub New(name As String, ID As Byte)
            MyName = name
            MyDescription = ""
            MyIsLocked = False
            MyID = ID
        End Sub

        ''' <summary>
        ''' Writes the layout the reading constructor expects, with the offset set to description
        ''' length plus 3 (the offset word and the length byte), so a reader lands right after the
        ''' description. Each parameter record follows the group, so on save a group's parameters
        ''' always come right after it.
        ''' </summary>
        Public Sub Save(ByRef file As Stream)
            file.WriteByte(GetEncodedBytesLength(MyName, MyIsLocked))
            file.WriteByte(Convert.ToByte(256 - MyID))
            SaveString(file, MyName)
            SaveUInt16(file, GetEncodedBytesLength(MyDescription) + 3)
            file.WriteByte(GetEncodedBytesLength(MyDescription))
            SaveString(file, MyDescription)

            For Each par In MyC3DParams
                par.Save(file)
            Next
        End Sub


        Public ReadOnly Property Name As String
            Get
                Return MyName
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return MyDescription
            End Get
        End Property

        Public ReadOnly Property ID As Byte
            Get
                Return MyID
            End Get
        End Property

        ''' <summary>
        ''' Accepting a Byte or a String lets the Array.IndexOf lookups in C3DFile find a group by
        ''' ID or by name; any other object matches only by reference.
        ''' </summary>
        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is Byte Then
                Return DirectCast(obj, Byte) = MyID
            ElseIf TypeOf obj Is String Then
                Return DirectCast(obj, String) = MyName
            Else
                Return obj Is Me
            End If
        End Function

        Public Sub SetParameterValue(paramName As String, ByRef value As Object, index As Integer())
            ' index is {block, position}: block 0 uses the name as given and block n adds n+1 to
            ' it, so {1, 45} on LABELS sets element 45 of LABELS2.
            If index(0) > 0 Then paramName &= (index(0) + 1).ToString()
            For Each par In MyC3DParams
                If par.Name = paramName Then
                    par.SetParameterValue(value, index(1))
                    Return
                End If
            Next
            'add parameter
            ReDim Preserve MyC3DParams(MyC3DParams.Length)
            ' A missing parameter is appended and tagged with this group's ID so a later save
            ' links it back to the group.
            MyC3DParams(MyC3DParams.Length - 1) = New C3D_PARAM(paramName, MyID)
            MyC3DParams(MyC3DParams.Length - 1).SetParameterValue(value, index(1))
        End Sub

    End Class

    ''' <summary>
    ''' Represents an individual parameter.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerDisplay("Name = {MyName} ID = {MyGroupID}")> _
    Private Class C3D_PARAM
        Inherits C3D_BASE
        ''' <summary>
        ''' The group ID as stored in a parameter record; it is positive and equals the owning
        ''' group's ID, which is how the loader pairs them.
        ''' </summary>
        Private MyGroupID As Byte
        ''' <summary>
        ''' The file being read, whose data format decodes the words and floats.
        ''' </summary>
        Private MyFile As C3DFile

        ''' <summary>
        ''' Adds a PARAM element with name, optional description and value; a scalar is written with
        ''' its own ToString, anything with dimensions through C3DConstants.ObjectArrayToString.
        ''' </summary>
        Public Sub SaveXML(ByRef parentXE As XElement)
            Dim paramXE As New XElement("PARAM")
            paramXE.@Name = MyName
            If String.IsNullOrEmpty(MyDescription) = False Then
                paramXE.@Description = MyDescription
            End If
            If MyValues.Length > 0 Then
                paramXE.@Value = If(MyDimensionCount = 0, MyValues(0).ToString, C3DConstants.ObjectArrayToString(MyValues))
            End If
            parentXE.Add(paramXE)
        End Sub


        ''' <summary>
        ''' Used in this file only for the placeholder parameter; it has no values and no file.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Builds an empty parameter for a group; values arrive later through SetParameterValue.
        ''' </summary>
        Public Sub New(name As String, groupID As Byte)
            MyName = name
            MyGroupID = groupID
        End Sub

        ''' <summary>
        ''' Record layout: name length (negated when locked), positive group ID, name, a 2-byte
        ''' offset to the next record, element size, dimension count, one byte per dimension, the
        ''' data, then description length and text. nEndIndex is taken from the offset, so index
        ''' ends on the next record whatever the data parsing consumed.
        ''' </summary>
        Public Sub New(ByRef index As Integer, ByRef data As Byte(), file As C3DFile)
            MyFile = file
            Dim nLength As Byte = data(index)
            If nLength > 128 Then
                nLength = (256 - nLength)
                MyIsLocked = True
            End If
            MyGroupID = data(index + 1)
            MyName = GetEncodedString(data, index + 2, nLength)
            index += nLength + 2
            Dim nEndIndex As Integer = index + MyFile.ToUInt16(data, index)
            ' Element size: 1, 2 or 4 bytes for numbers, or 255 for character data.
            MyReadObjectSizeInBytes = data(index + 2)
            MyDimensionCount = data(index + 3)
            ' An upper bound of -1 leaves an empty array when the parameter is a scalar.
            ReDim MyDimensionSizes(MyDimensionCount - 1)
            If MyDimensionCount > 0 Then
                For nId As Byte = 0 To MyDimensionCount - 1
                    MyDimensionSizes(nId) = data(index + 4 + nId)
                Next
            End If

            index += 4 + MyDimensionCount
            ' For character data the first dimension is the string length, so it is dropped from
            ' the count and each string is read as that many bytes; sizes {16, 3} give three
            ' strings of 16 bytes.
            If MyReadObjectSizeInBytes = 255 Then
                MyDimensionCount -= 1
                ' After the decrement, 0 means one string, 1 a list of strings and 2 a list of
                ' String arrays (sizes {length, inner, outer}); any other count throws.
                Select Case MyDimensionCount
                    Case 0
                        ReDim MyValues(0)
                        MyValues(0) = ExtractStringAndAdjustIndex(index, data, MyDimensionSizes(0))
                    Case 1
                        ReDim MyValues(MyDimensionSizes(1) - 1)
                        For nId1 As Integer = 0 To MyDimensionSizes(1) - 1
                            MyValues(nId1) = ExtractStringAndAdjustIndex(index, data, MyDimensionSizes(0))
                        Next
                    Case 2 'Multi Dimensional Array
                        ReDim MyValues(MyDimensionSizes(2) - 1)
                        For nId1 As Integer = 0 To MyDimensionSizes(2) - 1
                            MyValues(nId1) = New String(MyDimensionSizes(1) - 1) {}
                            For nId2 As Integer = 0 To MyDimensionSizes(1) - 1
                                MyValues(nId1)(nId2) = ExtractStringAndAdjustIndex(index, data, MyDimensionSizes(0))
                            Next
                        Next
                    Case Else
                        Throw New System.Exception("READING PARAMETER " & MyName & ": INVALID STRING DIMENSION")
                End Select
            Else
                ' One- and two-byte values are unsigned only for names listed in
                ' C3DConstants.C3D_UnsignedParameters; four-byte values are always Single, and any
                ' other size throws.
                Dim nType As Type
                Select Case MyReadObjectSizeInBytes
                    Case 1
                        If Array.IndexOf(C3DConstants.C3D_UnsignedParameters, MyName) >= 0 Then
                            nType = GetType(Byte)
                        Else
                            nType = GetType(SByte)
                        End If
                    Case 2
                        If Array.IndexOf(C3DConstants.C3D_UnsignedParameters, MyName) >= 0 Then
                            nType = GetType(UInt16)
                        Else
                            nType = GetType(Int16)
                        End If
                    Case 4
                        nType = GetType(Single)
                    Case Else
                        Throw New System.Exception("UNKNOWN TYPE IN PARAMETER")
                End Select

                ' Values are stored outermost dimension first, and the first file dimension varies
                ' fastest: sizes {3, 2} give two arrays of three values, and a 3-D parameter gives
                ' one 2-D array per outer entry indexed (middle, inner).
                Select Case MyDimensionCount
                    Case 0
                        ReDim MyValues(0)
                        MyValues(0) = ExtractValueAndAdjustIndex(index, data, nType)
                    Case 1
                        'read array and store to MyValues
                        ReDim MyValues(MyDimensionSizes(0) - 1)
                        For nId1 As Integer = 0 To MyDimensionSizes(0) - 1
                            MyValues(nId1) = ExtractValueAndAdjustIndex(index, data, nType)
                        Next
                    Case 2 'Multi Dimensional Array
                        ReDim MyValues(MyDimensionSizes(1) - 1)
                        For nId1 As Integer = 0 To MyDimensionSizes(1) - 1
                            MyValues(nId1) = Array.CreateInstance(nType, MyDimensionSizes(0))
                            For nId2 As Integer = 0 To MyDimensionSizes(0) - 1
                                MyValues(nId1)(nId2) = ExtractValueAndAdjustIndex(index, data, nType)
                            Next
                        Next
                    Case 3
                        ReDim MyValues(MyDimensionSizes(2) - 1)
                        For nId1 As Integer = 0 To MyDimensionSizes(2) - 1
                            MyValues(nId1) = Array.CreateInstance(nType, MyDimensionSizes(1), MyDimensionSizes(0))
                            For nId2 As Integer = 0 To MyDimensionSizes(1) - 1
                                For nId3 As Integer = 0 To MyDimensionSizes(0) - 1
                                    MyValues(nId1)(nId2, nId3) = ExtractValueAndAdjustIndex(index, data, nType)
                                Next
                            Next
                        Next
                    Case Else
                        Throw New System.Exception("READING PARAMETER " & MyName & ": INVALID DIMENSION")
                End Select

            End If
            ' The description follows the data directly; index then jumps to nEndIndex so the
            ' loader continues at the next record.
            nLength = data(index)
            MyDescription = GetEncodedString(data, index + 1, nLength)
            index = nEndIndex
        End Sub

        ''' <summary>
        ''' Reads a fixed-width field of len bytes and always advances index by len. If UTF-8
        ''' decoding produces the Unicode replacement character, the bytes are decoded as UTF-7
        ''' instead, which also records the original bytes for saving. Trailing whitespace and null
        ''' characters are removed, so a 16-byte field holding "HEEL" and twelve spaces returns
        ''' "HEEL".
        ''' </summary>
        Private Function ExtractStringAndAdjustIndex(ByRef index As Integer, ByRef data As Byte(), len As Integer) As String
            Dim s As String = GetEncodedString(data, index, len)
            If s.Contains("�") Then
                s = GetEncodedStringUTF7(data, index, len)
            End If
            Dim i As Integer = s.Length - 1
            While i >= 0 AndAlso (Char.IsWhiteSpace(s(i)) OrElse s(i) = vbNullChar)
                i -= 1
            End While
            index += len
            Return s.Substring(0, i + 1)
        End Function

        ''' <summary>
        ''' Reads one value of the given type and advances index by the size Len reports for it: 1
        ''' for Byte and SByte, 2 for the 16-bit types and 4 for Single. Multi-byte values go
        ''' through the file's converters, so byte order follows its data format.
        ''' </summary>
        Private Function ExtractValueAndAdjustIndex(ByRef index As Integer, ByRef data As Byte(), type As Type) As Object
            Dim ob As Object = Nothing
            If type Is GetType(Byte) Then
                ob = data(index)
            ElseIf type Is GetType(SByte) Then
                ' Reinterprets the byte as signed, so 200 becomes -56.
                If data(index) >= 128 Then
                    ob = Convert.ToSByte(data(index) - 256)
                Else
                    ob = Convert.ToSByte(data(index))
                End If
            ElseIf type Is GetType(UInt16) Then
                ob = MyFile.ToUInt16(data, index)
            ElseIf type Is GetType(Int16) Then
                ob = MyFile.ToInt16(data, index)
            ElseIf type Is GetType(Single) Then
                ob = MyFile.ToSingle(data, index)
            Else
                Throw New System.Exception("ExtractValueAndAdjustIndex() UNKNOWN TYPE")
            End If
            index += Len(ob)
            Return ob
        End Function

        ''' <summary>
        ''' Chooses the element size to write from the first stored value: 255 for strings and 1, 2
        ''' or 4 for numbers; any other type, such as Integer or Double, throws, which is why
        ''' C3DFile.SetParameterValue narrows those first. For strings it also returns through
        ''' maxStringLength the longest encoded string, never less than 16. With no values it
        ''' returns the size read from the file and leaves maxStringLength untouched.
        ''' </summary>
        Private Function GetObjectSizeInBytes(ByRef maxStringLength As Integer) As Byte
            If MyValues.Length = 0 Then Return MyReadObjectSizeInBytes
            Dim ob As Object = Nothing
            Dim nRank As Integer = 0
            maxStringLength = 16
            ' Only the first element, or the first item of the first array, decides the type for
            ' the whole parameter.
            If TypeOf MyValues(0) Is Array Then
                nRank = CType(MyValues(0), Array).Rank
                If nRank = 1 Then ob = MyValues(0)(0)
                If nRank = 2 Then ob = MyValues(0)(0, 0)
            Else
                ob = MyValues(0)
            End If
            If TypeOf ob Is String Then
                For i As Integer = 0 To MyValues.Length - 1
                    If nRank >= 1 Then
                        For j As Integer = 0 To CType(MyValues(i), Array).GetLength(0) - 1
                            If GetEncodedBytes(MyValues(i)(j).ToString()).Length > maxStringLength Then
                                maxStringLength = GetEncodedBytes(MyValues(i)(j).ToString()).Length
                            End If
                        Next
                    Else
                        If GetEncodedBytes(MyValues(i).ToString()).Length > maxStringLength Then
                            maxStringLength = GetEncodedBytes(MyValues(i).ToString()).Length
                        End If
                    End If
                Next
                Return 255
            ElseIf TypeOf ob Is Byte OrElse TypeOf ob Is SByte Then
                Return 1
            ElseIf TypeOf ob Is Short OrElse TypeOf ob Is UShort Then
                Return 2
            ElseIf TypeOf ob Is Single Then
                Return 4
            Else
                Throw New System.Exception("UNKNOWN TYPE ENCOUNTERED WHEN SAVING C3D FILE")
            End If
        End Function

        ''' <summary>
        ''' Writes the record in the reader's layout. The offset covers itself (2), the size byte,
        ''' the dimension count byte, one byte per dimension, the data, the description length byte
        ''' and the description, hence the constant 5; a scalar Int16 with no description takes 0 +
        ''' 2 + 0 + 5 = 7 bytes.
        ''' </summary>
        Public Sub Save(ByRef file As Stream)
            file.WriteByte(GetEncodedBytesLength(MyName, MyIsLocked))
            file.WriteByte(MyGroupID)
            SaveString(file, MyName)
            Dim maxStringLength As Integer
            Dim nBytesPerObject As Byte = GetObjectSizeInBytes(maxStringLength)
            ' Strings are written with their length as an extra first dimension and each one
            ' space-padded to maxStringLength, so three names with a longest of 20 bytes get
            ' dimensions {20, 3} and 60 data bytes.
            If nBytesPerObject = 255 Then
                SaveUInt16(file, MyDimensionCount + 1 + Me.ElementCount * maxStringLength + GetEncodedBytesLength(MyDescription) + 5)
                file.WriteByte(255)
                file.WriteByte(Convert.ToByte(MyDimensionCount + 1))
                ' With no values, the dimension sizes read from the file are written back
                ' unchanged.
                If MyValues.Length = 0 Then
                    For i As Integer = 0 To MyDimensionSizes.Length - 1
                        file.WriteByte(MyDimensionSizes(i))
                    Next
                Else
                    file.WriteByte(Convert.ToByte(maxStringLength))
                    ' For 2-D string values, the middle size is the length of the first inner
                    ' array.
                    If MyDimensionCount >= 2 Then file.WriteByte(Convert.ToByte(If(MyValues.Length > 0, CType(MyValues(0), Array).GetLength(0), MyDimensionSizes(1))))
                    If MyDimensionCount >= 1 Then file.WriteByte(Convert.ToByte(MyValues.Length))
                End If
                For i As Integer = 0 To MyValues.Length - 1
                    If MyDimensionCount = 2 Then
                        ' The cast requires each inner array to be a String array; every string is
                        ' padded to the same width.
                        For Each st As String In CType(MyValues(i), String())
                            SaveString(file, st, maxStringLength)
                        Next
                    Else
                        SaveString(file, MyValues(i).ToString, maxStringLength)
                    End If
                Next

            Else
                SaveUInt16(file, MyDimensionCount + Me.ElementCount * nBytesPerObject + GetEncodedBytesLength(MyDescription) + 5)
                file.WriteByte(nBytesPerObject)
                file.WriteByte(Convert.ToByte(MyDimensionCount))
                If MyValues.Length = 0 Then
                    For i As Integer = 0 To MyDimensionSizes.Length - 1
                        file.WriteByte(MyDimensionSizes(i))
                    Next
                Else
                    ' Dimension bytes go innermost first and come from the stored arrays: for 3-D
                    ' values, GetLength(1) and then GetLength(0) of the first element, followed by
                    ' the outer count, mirroring how the constructor built them.
                    If MyDimensionCount >= 3 Then file.WriteByte(Convert.ToByte(CType(MyValues(0), Array).GetLength(1)))
                    If MyDimensionCount >= 2 Then file.WriteByte(Convert.ToByte(CType(MyValues(0), Array).GetLength(0)))
                    If MyDimensionCount >= 1 Then file.WriteByte(Convert.ToByte(MyValues.Length))
                End If
                ' The innermost index varies fastest, as it did when read. Multi-byte values go
                ' through BitConverter, so they are written in the machine's byte order whatever
                ' format the file was read in.
                For i As Integer = 0 To MyValues.Length - 1
                    If MyDimensionCount >= 2 Then
                        For j As Integer = 0 To CType(MyValues(0), Array).GetLength(0) - 1
                            If MyDimensionCount >= 3 Then
                                For k As Integer = 0 To CType(MyValues(0), Array).GetLength(1) - 1
                                    If nBytesPerObject = 1 Then
                                        file.WriteByte(CType(MyValues(i), Byte(,))(j, k))
                                    Else
                                        file.Write(BitConverter.GetBytes(CType(MyValues(i), Array)(j, k)), 0, nBytesPerObject)
                                    End If
                                Next
                            Else
                                If nBytesPerObject = 1 Then
                                    file.WriteByte(CType(MyValues(i), Byte())(j))
                                Else
                                    file.Write(BitConverter.GetBytes(CType(MyValues(i), Array)(j)), 0, nBytesPerObject)
                                End If
                            End If
                        Next
                    Else
                        If nBytesPerObject = 1 Then
                            ' Masking keeps the low eight bits, so an SByte of -1 is written as
                            ' 255.
                            file.WriteByte(CByte(CInt(MyValues(i)) And &HFF))
                        Else
                            ' A Byte (an added event's GENERIC_FLAGS) is written as a Short, as GetBytes
                            ' has no Byte overload and Byte widens to both Short and Half.
                            file.Write(BitConverter.GetBytes(If(TypeOf MyValues(i) Is Byte, CShort(MyValues(i)), MyValues(i))), 0, nBytesPerObject)
                        End If
                    End If
                Next
            End If
            ' The description closes the record, where the reader expects it after the data.
            file.WriteByte(GetEncodedBytesLength(MyDescription))
            SaveString(file, MyDescription)
        End Sub


        Public ReadOnly Property Name As String
            Get
                Return MyName
            End Get
        End Property

        Public ReadOnly Property GroupID As Byte
            Get
                Return MyGroupID
            End Get
        End Property

        ''' <summary>
        ''' Number of top-level entries; for arrays of arrays this is the outer count.
        ''' GetParameterLength returns it, and AddParameterValue uses it as the next free position.
        ''' </summary>
        Public ReadOnly Property Length As Integer
            Get
                Return MyValues.Length()
            End Get
        End Property
        ''' <summary>
        ''' Total stored elements, assuming every inner array is as long as the first: three arrays
        ''' of four values give 12. Save uses it to size the record.
        ''' </summary>
        Public ReadOnly Property ElementCount As Integer
            Get
                If MyValues.Length = 0 Then
                    Return 0
                Else
                    If TypeOf MyValues(0) Is Array Then
                        Return MyValues.Length * CType(MyValues(0), Array).Length
                    Else
                        Return MyValues.Length
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Any read through this indexer flags the parameter as read, which keeps it out of
        ''' SaveAsXML's raw parameter output. An out-of-range index returns Nothing, so
        ''' GetParameterValue falls back to its default.
        ''' </summary>
        Default Public ReadOnly Property Value(index As Integer) As Object
            Get
                MyHasBeenRead = True
                If index >= 0 AndAlso index < MyValues.Length Then
                    Return MyValues(index)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property Read As Boolean
            Get
                Return MyHasBeenRead
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Empty parameters print as "?".
            If MyValues.Count() > 0 Then
                Return If(MyDimensionCount = 0, MyValues(0).ToString, C3DConstants.ObjectArrayToString(MyValues))
            Else
                Return "?"
            End If
        End Function

        ''' <summary>
        ''' Matching a String by name is what lets Array.IndexOf find a parameter in its group's
        ''' array.
        ''' </summary>
        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj Is String Then
                Return DirectCast(obj, String) = MyName
            Else
                Return obj Is Me
            End If
        End Function

        ''' <summary>
        ''' A negative index replaces all values with one scalar and sets zero dimensions. Otherwise
        ''' the value goes at that position, growing the array as needed. The first value written
        ''' into an empty parameter sets the dimension count to 1 plus the value's rank, so a number
        ''' or string gives a 1-D list and a Short array gives a 2-D parameter.
        ''' </summary>
        Public Sub SetParameterValue(ByRef value As Object, index As Integer)
            If index < 0 Then
                ReDim MyValues(0)
                MyValues(0) = value
                MyDimensionCount = 0
            Else
                If MyValues.Length = 0 Then MyDimensionCount = 1 + If(TypeOf value Is Array, CType(value, Array).Rank, 0)
                If MyValues.Length <= index Then ReDim Preserve MyValues(index)
                MyValues(index) = value
            End If
        End Sub

        ''' <summary>
        ''' For character data this count excludes the string-length dimension, which Save adds
        ''' back.
        ''' </summary>
        Private MyDimensionCount As Integer = 0
        Private MyValues() As Object = New Object() {}
        ''' <summary>
        ''' Set only by the reading constructor; 255 marks character data.
        ''' </summary>
        Private MyReadObjectSizeInBytes As Byte = 0 'basic data type size
        ''' <summary>
        ''' Dimension sizes as read, innermost first; Save falls back to them only when there are no
        ''' values.
        ''' </summary>
        Private MyDimensionSizes() As Byte = New Byte() {}
        ''' <summary>
        ''' Set by the indexer and checked by SaveAsXML.
        ''' </summary>
        Private MyHasBeenRead As Boolean = False

    End Class

    ''' <summary>
    ''' Holds the name, description and lock status for C3DParams and C3DGroups.
    ''' </summary>
    ''' <remarks></remarks>
    Private Class C3D_BASE
        ''' <summary>
        ''' Given a String will return the encoded byte array.
        ''' </summary>
        ''' <param name="s"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function GetEncodedBytes(s As String) As Byte()
            ' Strings that were decoded through UTF-7 get back their original bytes, so saving
            ' reproduces them; everything else is encoded as UTF-8.
            If UTF7Dictionary.ContainsKey(s) Then
                Return UTF7Dictionary(s)
            Else
                Return Encoding.UTF8.GetBytes(s)
            End If
        End Function

        ''' <summary>
        ''' Given an array of bytes and a starting index and length, will return the encoded string.
        ''' </summary>
        ''' <param name="data"></param>
        ''' <param name="index"></param>
        ''' <param name="nLength"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function GetEncodedString(data() As Byte, index As Integer, nLength As Integer) As String
            Return Encoding.UTF8.GetString(data, index, nLength)
        End Function

        ''' <summary>
        ''' Given an array of bytes and a starting index and length, will return the encoded string using UTF-7.
        ''' This is required as the most recent version of VB will not correctly extract some strings.
        ''' </summary>
        ''' <param name="data"></param>
        ''' <param name="index"></param>
        ''' <param name="nLength"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function GetEncodedStringUTF7(data() As Byte, index As Integer, nLength As Integer) As String
            ' Copies the field and decodes it as UTF-7. The trimmed result is stored with the
            ' copied bytes in the shared dictionary so GetEncodedBytes can write those bytes back;
            ' the first bytes seen for a given string are the ones kept.
            Dim bDataM(nLength - 1) As Byte
            Array.Copy(data, index, bDataM, 0, nLength)
            Dim s As String = System.Text.Encoding.UTF7.GetString(bDataM, 0, nLength)
            If Not UTF7Dictionary.ContainsKey(s.Trim) Then UTF7Dictionary.Add(s.Trim, bDataM)
            Return s
        End Function

        ''' <summary>
        ''' Shared by every instance and every loaded file, and only ever added to.
        ''' </summary>
        Private Shared UTF7Dictionary As New Dictionary(Of String, Byte())

        ''' <summary>
        ''' Given a string will return the length in bytes of the encoded string as a single byte.
        ''' </summary>
        ''' <param name="s"></param>
        ''' <param name="bNegate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function GetEncodedBytesLength(s As String, Optional bNegate As Boolean = False) As Byte
            ' With bNegate the length is stored as 256 minus it, the form both readers treat as a
            ' locked name: five bytes become 251. Lengths above 255 make Convert.ToByte throw.
            If bNegate Then
                Return Convert.ToByte(256 - GetEncodedBytes(s).Length)
            Else
                Return Convert.ToByte(GetEncodedBytes(s).Length)
            End If
        End Function

        ''' <summary>
        ''' Saves a padded string (len = Max(s.Length, fixedLength)) to file stream.
        ''' No length specifier. Fixed length string.
        ''' </summary>
        ''' <param name="file">Output stream</param>
        ''' <param name="s">String to be saved</param>
        ''' <param name="fixedLength"></param>
        ''' <remarks></remarks>
        Protected Sub SaveString(ByRef file As Stream, ByRef s As String, Optional fixedLength As Integer = 0)
            ' Strings shorter than fixedLength are padded with spaces (byte 32) up to it; longer
            ' ones are written in full, so fixed-width callers must pass at least the longest
            ' length, as the parameter Save does.
            Dim barr As Byte() = GetEncodedBytes(s)
            If barr.Length < fixedLength Then
                Dim i As Integer = barr.Length
                ReDim Preserve barr(fixedLength - 1)
                While i < barr.Length
                    barr(i) = 32 'space
                    i += 1
                End While
            End If
            file.Write(barr, 0, barr.Length)
        End Sub

        Protected MyName As String
        Protected MyDescription As String = ""
        Protected MyIsLocked As Boolean = False
    End Class

    ''' <summary>
    ''' Saves a 2-byte unsigned value, low byte first, to file stream.
    ''' Shared so that C3DFile and its groups and parameters use the same writer.
    ''' </summary>
    ''' <param name="file">Output stream</param>
    ''' <param name="value">Value to be saved; values outside 0 to 65535 throw OverflowException</param>
    ''' <remarks></remarks>
    Private Shared Sub SaveUInt16(ByRef file As Stream, value As UInt16)
        file.Write(BitConverter.GetBytes(value), 0, 2)
    End Sub


    ''' <summary>
    ''' Block number (1-based, 512 bytes per block) where the parameter section starts; it comes
    ''' from the header's first byte and is written back there on save.
    ''' </summary>
    Private MyParamSectionStart As Byte = 0 '2 bytes
    ''' <summary>
    ''' Read from the first two bytes of the parameter section and written back unchanged on save.
    ''' </summary>
    Private MyParamHeaderID As UInt16 = 0   '2 bytes

    ''' <summary>
    ''' Starts True; a failed load or save clears it and fills MyErrorMessage.
    ''' </summary>
    Private MyFileIsValid As Boolean = True
    Private MyErrorMessage As String
    ''' <summary>
    ''' Holds every byte of the file; it is set to Nothing when the second header byte fails its
    ''' check.
    ''' </summary>
    Friend MyC3DData As Byte() = Nothing 'contains entire c3d file
    ''' <summary>
    ''' Sized for 128 groups while loading, then trimmed to the number found.
    ''' </summary>
    Private MyC3DGroups(0 To 127) As C3D_GROUP

    Private MyFilePath As String = ""

    Private MySubjects() As C3DSubject = New C3DSubject() {}
    Private MyEvents() As C3DEvent = New C3DEvent() {}
    Private MyTrajectories() As C3DTrajectory = New C3DTrajectory() {}
    Private MyAnalogChannels() As C3DAnalogChannel = New C3DAnalogChannel() {}
    Private MyContexts() As C3DContext = New C3DContext() {}
    Private MyParameters() As C3DParameter = New C3DParameter() {}
    Private MyForcePlates() As C3DForcePlate = New C3DForcePlate() {}

    ''' <summary>
    ''' Built from POINT:TYPE_GROUPS while loading and extended by GetTypeGroupFromUnit.
    ''' </summary>
    Private MyTypeGroups() As C3DTypeGroup = New C3DTypeGroup() {}

    Private MyMovieDelays As New List(Of Single)
    Private MyMovieIDs As New List(Of String)


    ''' <summary>
    ''' Complete file path of the c3d file.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FilePath As String
        Get
            Return MyFilePath
        End Get
    End Property

    ''' <summary>
    ''' File name component of the c3d file.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FileName As String
        Get
            Return Path.GetFileName(MyFilePath)
        End Get
    End Property

    Private MyVideoRate As Single = 0
    Private MyVideoScale As Single = 1.0
    Private MyGeneralAnalogScale As Single = 1.0
    ''' <summary>
    ''' Analog samples per channel in each video frame, from header bytes 18 and 19; it scales
    ''' BytesPerFrame and the analog loop in Save.
    ''' </summary>
    Private MyAnalogToVideoRatio As Integer = 0
    ''' <summary>
    ''' Start from the header words, then are replaced by the TRIAL values, which may exceed 65535.
    ''' </summary>
    Private MyStartFrame As Integer = 0
    Private MyEndFrame As Integer = 0
    ''' <summary>
    ''' From SUBJECTS:USES_PREFIXES; any nonzero value means True.
    ''' </summary>
    Private MyUsesPrefixes As Boolean = False
    Private MyIsStatic As Boolean = False

    Private MyAnalogFormat As EC3DAnalogFormats

    ''' <summary>
    ''' Indicates whether the file is valid or not (i.e., whether or not it was succesfully loaded).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return MyFileIsValid
        End Get
    End Property


    ''' <summary>
    ''' Error Message in the event the file is not valid.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ErrorMessage As String
        Get
            Return MyErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' The number of analog datapoints per video datapoints
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AnalogToVideoRatio As Integer
        Get
            Return MyAnalogToVideoRatio
        End Get
    End Property

    ''' <summary>
    ''' Number of subjects stored in the C3DFile.
    ''' Typically 1.
    ''' Only not 1 in rare circumstances of dual-subject constructs or when performing inverse kinematics
    ''' solving.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SubjectCount As Integer
        Get
            Return MySubjects.Length
        End Get
    End Property


    ''' <summary>
    ''' Comma delimited list of all the subject names stored in the C3DFile.
    ''' Empty string when SubjectCount = 0
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SubjectNames As String
        Get
            ' Commas go only between names, so one subject gives its bare name and none gives "".
            Dim s As String = ""
            For Each sub1 In MySubjects
                If s.Length > 0 Then s &= ","
                s &= sub1.Name
            Next
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Number of events stored in the C3DFile.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EventCount As Integer
        Get
            Return MyEvents.Length
        End Get
    End Property

    ''' <summary>
    ''' Number of trajectories stored in the C3DFile.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TrajectoryCount As Integer
        Get
            Return MyTrajectories.Length
        End Get
    End Property

    ''' <summary>
    ''' Number of analog channels stored in the C3DFile.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AnalogChannelCount As Integer
        Get
            Return MyAnalogChannels.Length
        End Get
    End Property

    ''' <summary>
    ''' Number of motion capture contexts stored in the C3DFile.
    ''' Typically is 1 or 2.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ContextCount As Integer
        Get
            Return MyContexts.Length
        End Get
    End Property


    Public ReadOnly Property ParameterCount As Integer
        Get
            Return MyParameters.Length
        End Get
    End Property

    Public ReadOnly Property ForceplateCount As Integer
        Get
            Return MyForcePlates.Length
        End Get
    End Property

    ''' <summary>
    ''' Default start frame when reading the C3D file. First frame stored in the file.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property StartFrame As Integer
        Get
            Return MyStartFrame
        End Get
    End Property

    ''' <summary>
    ''' Last frame stored in the c3dfile.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EndFrame As Integer
        Get
            Return MyEndFrame
        End Get
    End Property

    ''' <summary>
    ''' Video Capture Frame Rate (in Hz). Typically either 50 or 100.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VideoRate As Single
        Get
            Return MyVideoRate
        End Get
    End Property

    ''' <summary>
    ''' Bytes taken by one frame of trajectory and analog data, computed at the end of loading.
    ''' </summary>
    Friend ReadOnly Property BytesPerFrame As Integer
        Get
            Return MyBytesPerFrame
        End Get
    End Property
    Friend ReadOnly Property UsesPrefixes As Boolean
        Get
            Return MyUsesPrefixes
        End Get
    End Property

    Friend ReadOnly Property IsStatic As Boolean
        Get
            Return MyIsStatic
        End Get
    End Property

    'multiply point data by this to get to unit
    Friend ReadOnly Property VideoScale As Single
        Get
            Return MyVideoScale
        End Get
    End Property

    'multiply the analog value by this to get raw value
    Friend ReadOnly Property GeneralAnalogScale As Single
        Get
            Return MyGeneralAnalogScale
        End Get
    End Property

    Friend ReadOnly Property AnalogFormat As EC3DAnalogFormats
        Get
            Return MyAnalogFormat
        End Get
    End Property

    ''' <summary>
    ''' A negative scale marks floating-point frame data, which makes each stored unit 4 bytes
    ''' instead of 2.
    ''' </summary>
    Friend ReadOnly Property UsesFloatingPoint As Boolean
        Get
            Return MyVideoScale < 0.0
        End Get
    End Property

    ''' <summary>
    ''' Return [index, len] for first available block of len &lt; 255
    ''' </summary>
    ''' <param name="groupName"></param>
    ''' <param name="paramName"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddParameterValue(groupName As String, paramName As String, ByRef value As Object) As Integer()
        ' Tries paramName, then paramName2, paramName3 and so on, and appends value at the end of
        ' the first one holding fewer than 255 entries, creating it if absent. With LABELS full at
        ' 255 and LABELS2 holding 10, the value goes to LABELS2 at position 10 and {1, 10} is
        ' returned.
        Dim nId As Integer = 0
        Dim s As String = paramName
        Do
            Dim nLength As Integer = GetParameterLength(groupName, paramName)
            If nLength < 255 Then
                SetParameterValue(groupName, paramName, value, {0, nLength})
                Return {nId, nLength}
            Else
                nId += 1
                paramName = s & (nId + 1).ToString()
            End If
        Loop
    End Function

    Public Sub SetParameterValue(groupName As String, paramName As String, ByRef value As Object, index As Integer())
        ' Integers become Short and Doubles become Single because the parameter writer handles
        ' only Byte, SByte, Short, UShort, Single and String; an Integer outside the Short range
        ' makes the conversion throw.
        If TypeOf value Is Integer Then
            value = CType(value, Short)
        ElseIf TypeOf value Is Double Then
            value = CType(value, Single)
        End If

        ' While searching by name, tracks the highest ID so that a new group gets the next one:
        ' with IDs 1 to 5 present, a new group gets 6.
        Dim nMax As Byte = 0
        For Each grp In MyC3DGroups
            If grp.Name = groupName Then
                grp.SetParameterValue(paramName, value, index)
                Return
            ElseIf grp.ID > nMax Then
                nMax = grp.ID
            End If
        Next

        'add group
        ReDim Preserve MyC3DGroups(MyC3DGroups.Length)
        MyC3DGroups(MyC3DGroups.Length - 1) = New C3D_GROUP(groupName, nMax + 1)
        MyC3DGroups(MyC3DGroups.Length - 1).SetParameterValue(paramName, value, index)
    End Sub

    ''' <summary>
    ''' Returns 0 when the group or parameter is missing, which AddParameterValue treats as an empty
    ''' slot.
    ''' </summary>
    Public Function GetParameterLength(groupName As String, paramName As String) As Integer
        Dim nGroupId As Integer = Array.IndexOf(MyC3DGroups, groupName)
        If nGroupId < 0 Then Return 0
        Dim nParamId As Integer = Array.IndexOf(MyC3DGroups(nGroupId).MyC3DParams, paramName)
        If nParamId < 0 Then Return 0
        Return MyC3DGroups(nGroupId).MyC3DParams(nParamId).Length()
    End Function

    Public Function GetParameterValue(groupName As String, paramName As String, index As Integer, defaultValue As Object) As Object
        ' Splits a flat index into blocks of 255: 300 becomes {1, 45}, which reads element 45 of
        ' the parameter whose name carries the suffix 2.
        Return GetParameterValue(groupName, paramName, {index \ 255, index Mod 255}, defaultValue)
    End Function
    ''' <summary>
    ''' Group and parameter are found by name through the Equals overrides; block 0 uses paramName
    ''' itself and block n adds n+1. Falls back to defaultValue when the group, parameter or
    ''' position is missing; a successful lookup marks the parameter as read.
    ''' </summary>
    Public Function GetParameterValue(groupName As String, paramName As String, index As Integer(), defaultValue As Object) As Object
        Dim nGroupId As Integer = Array.IndexOf(MyC3DGroups, groupName)
        If nGroupId < 0 Then Return defaultValue
        Dim s As String = paramName
        If index(0) > 0 Then s &= (index(0) + 1).ToString()
        Dim nParamId As Integer = Array.IndexOf(MyC3DGroups(nGroupId).MyC3DParams, s)
        If nParamId < 0 Then Return defaultValue
        Return If(MyC3DGroups(nGroupId).MyC3DParams(nParamId)(index(1)), defaultValue)
    End Function

    ''' <summary>
    ''' Returns the analog channel numbers of force plate index(1). A 2-D CHANNEL parameter yields
    ''' the plate's whole row at once. Otherwise the channels form one flat list where each earlier
    ''' plate of type 3 uses 8 entries and every other plate 6; with earlier plates of types 2 and
    ''' 3, plate 2 starts at entry 14.
    ''' </summary>
    Friend Function GetIndicesForPlate(index As Integer()) As Int16()
        ' An exception during the direct lookup is ignored and the flat layout is tried.
        Try
            Dim ob As Object = GetParameterValue("FORCE_PLATFORM", "CHANNEL", index(1), -1)
            If TypeOf ob Is Int16() Then Return ob
        Catch ex As Exception
        End Try
        Dim nFirst As Integer = 0
        For i As Integer = 0 To index(1) - 1
            If MyForcePlates(i).PlateType = 3 Then
                nFirst += 8
            Else
                nFirst += 6
            End If
        Next
        Dim nCount As Integer = 6
        If MyForcePlates(index(1)).PlateType = 3 Then nCount = 8
        Dim arr(nCount - 1) As Int16
        For i As Integer = nFirst To nFirst + nCount - 1
            ' The flat index goes through the 255-entry blocks, so long channel lists continue in
            ' CHANNEL2; a missing entry yields -1.
            Dim ob = GetParameterValue("FORCE_PLATFORM", "CHANNEL", i, -1)
            If TypeOf ob Is Int16() Then
                Return ob
            Else
                arr(i - nFirst) = CType(ob, Int16)
            End If
        Next
        Return arr
    End Function


    ''' <summary>
    ''' TRIAL:CAMERA_RATE, defaulting to the video rate.
    ''' </summary>
    Private MyCameraRate As Double
    ''' <summary>
    ''' TRIAL:VIDEO_RATE_DIVIDER, defaulting to 1; the camera rate divided by it must equal the
    ''' video rate.
    ''' </summary>
    Private MyVideoRateDivider As Integer
    Private MyBytesPerFrame As Integer
    ''' <summary>
    ''' The format of this file's floats and words, from its processor type byte.
    ''' </summary>
    Private MyDataFormat As EC3DDataFormats = EC3DDataFormats.PC

    ''' <summary>
    ''' Fallbacks returned by the Get methods when nothing matches; position -1 is never handed out
    ''' by ReadGroup or SetTrajectory, whose positions start at 0.
    ''' </summary>
    Private MyInvalidSubject As C3DSubject = New C3DSubject({0, -1}, Me)
    Private MyInvalidTrajectory As C3DTrajectory = New C3DTrajectory({0, -1}, Me)
    Private MyInvalidAnalogChannel As C3DAnalogChannel = New C3DAnalogChannel({0, -1}, Me)
    Private MyInvalidEvent As C3DEvent = New C3DEvent({0, -1}, Me)
    Private MyInvalidParameter As C3DParameter = New C3DParameter({0, -1}, Me)
    Private MyInvalidContext As C3DContext = New C3DContext({0, -1}, Me)
    Private MyInvalidForceplate As C3DForcePlate = New C3DForcePlate({0, -1}, Me)
    Private MyInvalidPARAM As C3D_PARAM = New C3D_PARAM()

    ''' <summary>
    ''' Creates arr with one element per entry of the USED parameter in item.GroupName's group (a
    ''' missing USED gives an empty array) and fills it with clones of item, each given its {block,
    ''' position} pair; item 299 gets {1, 44}.
    ''' </summary>
    Private Sub ReadGroup(ByRef arr As Array, ByRef item As C3DBase)
        arr = Array.CreateInstance(item.GetType, CType(GetParameterValue(item.GroupName, "USED", 0, 0), Integer))
        For i As Integer = 0 To arr.GetLength(0) - 1
            arr(i) = item.Clone({i \ 255, i Mod 255})
        Next

    End Sub

    ''' <summary>
    ''' 16-bit words are big-endian in MIPS files and little-endian in PC and DEC files.
    ''' </summary>
    Friend Function ToUInt16(ByRef data() As Byte, index As Integer) As UInt16
        ' Bytes 0x01, 0x02 read as 513 in PC and DEC files and as 258 in MIPS files.
        If MyDataFormat <> EC3DDataFormats.MIPS Then Return BitConverter.ToUInt16(data, index)
        Return CUShort(data(index)) << 8 Or data(index + 1)
    End Function

    Friend Function ToInt16(ByRef data() As Byte, index As Integer) As Int16
        ' Keeps the 16 bits and reinterprets them as signed, so 65535 becomes -1.
        Return BitConverter.ToInt16(BitConverter.GetBytes(ToUInt16(data, index)), 0)
    End Function

    Friend Function ToSingle(ByRef data() As Byte, index As Integer) As Single
        ' PC bytes go straight to BitConverter. DEC bytes are reordered by swapping their two
        ' 16-bit halves, and MIPS bytes are fully reversed.
        If MyDataFormat = EC3DDataFormats.PC Then Return BitConverter.ToSingle(data, index)
        Dim decOrder As SByte() = New SByte() {2, 3, 0, 1}
        Dim mipsOrder As SByte() = New SByte() {3, 2, 1, 0}
        Dim target As SByte() = If(MyDataFormat = EC3DDataFormats.DEC, decOrder, mipsOrder)
        Dim newbytes() As Byte = New Byte(3) {}
        For i As Integer = 0 To 3
            newbytes(target(i)) = data(index + i)
        Next
        ' Lowering the top byte by one lowers the exponent by two, dividing the value by four. An
        ' all-zero pattern stays zero, and a top byte of 0 wraps to 255.
        If MyDataFormat = EC3DDataFormats.DEC Then
            If newbytes(0) <> 0 OrElse newbytes(1) <> 0 OrElse newbytes(2) <> 0 OrElse newbytes(3) <> 0 Then
                If (newbytes(3) = 0) Then
                    newbytes(3) = 255
                Else
                    newbytes(3) -= 1
                End If
            End If
        End If
        ' The converted bytes are a copy, so data keeps the bytes as stored.
        Return BitConverter.ToSingle(newbytes, 0)
    End Function

    ''' <summary>
    ''' Initializes a new instance from the specified C3D file.
    ''' Should check to see if the file is valid after loading.
    ''' </summary>
    ''' <param name="filepath"></param>
    ''' <remarks></remarks>
    Public Sub New(filepath As String)
        ' Any exception while loading is caught below and becomes IsValid = False with
        ' ErrorMessage set, so callers check IsValid instead of catching.
        Try
            ' The extension is forced to .c3d, so a path with another extension opens the .c3d
            ' file beside it.
            filepath = Path.ChangeExtension(filepath, ".c3d")
            If IO.File.Exists(filepath) Then
                MyFilePath = filepath
                Dim fs As FileStream = IO.File.OpenRead(MyFilePath)
                ReDim MyC3DData(0 To CInt(fs.Length - 1))
                fs.Read(MyC3DData, 0, MyC3DData.Length)
                fs.Close()
            Else
                Throw New System.Exception("File does not exist!")
            End If

            MyParamSectionStart = MyC3DData(0)
            ' A file whose second byte is not 80 is rejected without an error message, and its
            ' data is released.
            If MyC3DData(1) <> 80 Then
                MyC3DData = Nothing
                MyFileIsValid = False
                Return
            End If
            ' The header's first byte is a 1-based block number with 512-byte blocks, so a value
            ' of 2 puts the parameter section at byte 512.
            Dim i As Integer = (MyParamSectionStart - 1) * 512 'i = index of first Group/Parameter
            If i >= MyC3DData.Length Then Throw New System.Exception("NO PARAMETER SECTION IN C3D FILE!")
            ' This is the processor type byte of the parameter header: 84 is PC, 85 is DEC and 86
            ' is MIPS. It must be set before the header words and Singles are read, because
            ' ToUInt16 and ToSingle depend on it.
            Select Case MyC3DData(i + 3)
                Case 84
                    MyDataFormat = EC3DDataFormats.PC
                Case 85
                    MyDataFormat = EC3DDataFormats.DEC
                Case 86
                    MyDataFormat = EC3DDataFormats.MIPS
                Case Else
                    Throw New System.Exception("UNKNOWN DATA FORMAT - INVALID C3D FILE")
            End Select

            ' Header fields at byte offsets 2 to 20, read only after the data format is known.
            Dim pointCount As UInt16 = ToUInt16(MyC3DData, 2)
            Dim analogSamplesPerFrame As UInt16 = ToUInt16(MyC3DData, 4)
            MyStartFrame = ToUInt16(MyC3DData, 6)
            MyEndFrame = ToUInt16(MyC3DData, 8)
            MyVideoScale = ToSingle(MyC3DData, 12)
            Dim firstDataBlock As UInt16 = ToUInt16(MyC3DData, 16)
            ' Read signed; this ratio multiplies the analog part of every frame.
            MyAnalogToVideoRatio = ToInt16(MyC3DData, 18)
            MyVideoRate = ToSingle(MyC3DData, 20)

            'parameter section start
            MyParamHeaderID = BitConverter.ToInt16(MyC3DData, i)
            Dim iNextParameterOffset As Byte = MyC3DData(i + 2)
            Dim iProcessorType As Byte = MyC3DData(i + 3)
            i += 4

            Dim allParams As New List(Of C3D_PARAM)
            Dim groupCount As Integer = 0
            Dim paramCount(0 To 127) As Integer
            Array.Clear(paramCount, 0, 128)
            ' Each record constructor advances i past its record, so the loop walks the section
            ' until a record whose ID byte is 0 or until the first data block begins. An ID byte
            ' of 128 or more marks a group; smaller values are a parameter's group ID.
            While MyC3DData(i + 1) <> 0 AndAlso i < 512 * (firstDataBlock - 1)
                If MyC3DData(i + 1) >= 128 Then ' is a group
                    Dim grp As New C3D_GROUP(i, MyC3DData, Me)
                    MyC3DGroups(groupCount) = grp
                    groupCount += 1
                Else ' is a parameter
                    Dim par As New C3D_PARAM(i, MyC3DData, Me)
                    allParams.Add(par)
                    ' Counts parameters per group ID so each group's array can be sized before
                    ' filling, even when a parameter precedes its group.
                    paramCount(par.GroupID) += 1
                End If
            End While

            ' Trims the 128-slot array to the groups found, so later For Each loops see no empty
            ' slots.
            ReDim Preserve MyC3DGroups(groupCount - 1)
            For nId As Integer = 0 To MyC3DGroups.Length - 1
                ' Here paramCount is indexed by group ID; after the clear below, it is indexed by
                ' group position.
                ReDim MyC3DGroups(nId).MyC3DParams(paramCount(MyC3DGroups(nId).ID) - 1)
            Next

            Array.Clear(paramCount, 0, 128)
            For Each par In allParams
                ' Finds the owning group through C3D_GROUP.Equals with a Byte; a parameter whose
                ' group ID matches no group is dropped.
                Dim nId As Integer = Array.IndexOf(MyC3DGroups, par.GroupID)
                If nId >= 0 Then
                    MyC3DGroups(nId).MyC3DParams(paramCount(nId)) = par
                    paramCount(nId) += 1
                End If
            Next

            ' From here on, each GetParameterValue call marks its parameter as read, which keeps
            ' it out of the GROUP elements of SaveAsXML.
            MyUsesPrefixes = CInt(GetParameterValue("SUBJECTS", "USES_PREFIXES", 0, 0)) <> 0
            ReadGroup(MySubjects, New C3DSubject({0, 0}, Me))
            ReadGroup(MyContexts, New C3DContext({0, 0}, Me))
            ReadGroup(MyEvents, New C3DEvent({0, 0}, Me))
            ReadGroup(MyTrajectories, New C3DTrajectory({0, 0}, Me))
            ReadGroup(MyAnalogChannels, New C3DAnalogChannel({0, 0}, Me))
            ReadGroup(MyParameters, New C3DParameter({0, 0}, Me))
            ReadGroup(MyForcePlates, New C3DForcePlate({0, 0}, Me))

            ' Events stay sorted; GetEvents and GetEventPairs return times in this order, and
            ' AddEvent sorts again.
            Array.Sort(MyEvents)

            Dim t As Integer = GetParameterLength("POINT", "TYPE_GROUPS")
            ReDim MyTypeGroups(t - 1)
            For ii As Integer = 0 To t - 1
                ' Each TYPE_GROUPS entry is a String array whose second and first items go to
                ' C3DTypeGroup; entries that are not String arrays leave their slot Nothing.
                Dim typeGroupNames As String() = CType(GetParameterValue("POINT", "TYPE_GROUPS", ii, Nothing), String())
                If typeGroupNames IsNot Nothing Then MyTypeGroups(ii) = New C3DTypeGroup(typeGroupNames(1), typeGroupNames(0), Me)
            Next


            ' Frame numbers above 65535 span two 16-bit entries, frame = second × 65536 + first,
            ' so {10, 1} gives 65546. When the second entry is 0, the first must equal the header
            ' value.
            Dim nActualStartFieldP1 As Integer = CInt(GetParameterValue("TRIAL", "ACTUAL_START_FIELD", 0, MyStartFrame))
            Dim nActualStartFieldP2 As Integer = CInt(GetParameterValue("TRIAL", "ACTUAL_START_FIELD", 1, 0))
            Dim nActualEndFieldP1 As Integer = CInt(GetParameterValue("TRIAL", "ACTUAL_END_FIELD", 0, MyEndFrame))
            Dim nActualEndFieldP2 As Integer = CInt(GetParameterValue("TRIAL", "ACTUAL_END_FIELD", 1, 0))

            If nActualStartFieldP2 = 0 AndAlso nActualStartFieldP1 <> MyStartFrame Then Throw New System.Exception("TRIAL:ACTUAL_START_FIELD parameter does not match the header")
            If nActualEndFieldP2 = 0 AndAlso nActualEndFieldP1 <> MyEndFrame Then Throw New System.Exception("TRIAL:ACTUAL_END_FIELD parameter does not match the header")

            MyStartFrame = nActualStartFieldP2 * &H10000 + nActualStartFieldP1
            MyEndFrame = nActualEndFieldP2 * &H10000 + nActualEndFieldP1
            Dim nNumFrames As Integer = MyEndFrame - MyStartFrame + 1
            ' The results are discarded; the calls only mark POINT:FRAMES and ANALOG:RATE as read,
            ' so SaveAsXML leaves them out.
            GetParameterValue("POINT", "FRAMES", 0, -1)
            GetParameterValue("ANALOG", "RATE", 0, 0)

            ' A nonzero IS_STATIC gives True: for 1, (1 = 0) is False, CInt gives 0, and 0 = 0 is
            ' True.
            MyIsStatic = CInt(GetParameterValue("SUBJECTS", "IS_STATIC", 0, 0) = 0) = 0
            MyGeneralAnalogScale = CType(GetParameterValue("ANALOG", "GEN_SCALE", 0, 1.0), Single)

            ' Parameters that repeat header values must agree with them or loading fails with this
            ' message; a missing parameter defaults to the header value and passes.
            If CType(GetParameterValue("POINT", "SCALE", 0, MyVideoScale), Single) <> MyVideoScale Then Throw New System.Exception("POINT:SCALE parameter does not match the header")
            If CType(GetParameterValue("POINT", "RATE", 0, MyVideoRate), Single) <> MyVideoRate Then Throw New System.Exception("POINT:RATE parameter does not match the header")

            MyCameraRate = CType(GetParameterValue("TRIAL", "CAMERA_RATE", 0, MyVideoRate), Single)
            MyVideoRateDivider = CInt(GetParameterValue("TRIAL", "VIDEO_RATE_DIVIDER", 0, 1))

            ' With the defaults this is VideoRate / 1 = VideoRate, so it only fails when TRIAL
            ' values disagree.
            If MyCameraRate / MyVideoRateDivider <> MyVideoRate Then Throw New System.Exception("TRIAL:CAMERA_RATE parameter does not match the header")

            Dim AnalogFormatString As String = GetParameterValue("ANALOG", "FORMAT", 0, "SIGNED").ToString()
            ' Anything other than exactly "UNSIGNED", including a missing FORMAT, means signed.
            MyAnalogFormat = If(AnalogFormatString <> "UNSIGNED", EC3DAnalogFormats.Signed, EC3DAnalogFormats.Unsigned)
            ' A frame holds four units per trajectory and AnalogToVideoRatio units per analog
            ' channel: 10 trajectories and 6 channels at a ratio of 10 with float units take (40 +
            ' 60) × 4 = 400 bytes.
            Dim nBytesPerUnit As Integer = If(UsesFloatingPoint = False, 2, 4)

            ' INITIALIZE THE BYTES PER FRAME

            MyBytesPerFrame = (MyTrajectories.Length * 4 + MyAnalogChannels.Length * MyAnalogToVideoRatio) * nBytesPerUnit

            ' The DATA_START parameter must match the header's first-data-block word.
            Dim nPointDataStart As Integer = GetParameterValue("POINT", "DATA_START", 0, firstDataBlock)
            If nPointDataStart <> firstDataBlock Then Throw New System.Exception("POINT:DATA_START value does not match the header information")


            If firstDataBlock >= 0 Then
                ' DataStartIndex is each item's byte offset in the first frame: trajectories take
                ' four units each in order, then analog channels one unit each. With 2-byte units
                ' and a first data block of 5, the first trajectory starts at 2048 and the second
                ' at 2056.
                i = 512 * (firstDataBlock - 1)
                For Each t1 In MyTrajectories
                    t1.DataStartIndex = i
                    i += nBytesPerUnit * 4
                Next
                For Each t1 In MyAnalogChannels
                    t1.DataStartIndex = i
                    i += nBytesPerUnit
                Next

            End If

        Catch ex As Exception
            ' Whatever was set before the failure remains; only IsValid and ErrorMessage signal
            ' it.
            MyFileIsValid = False
            MyErrorMessage = "Error reading C3D file: " & MyFilePath & vbCrLf & vbCrLf & ex.Message
        End Try

    End Sub


    ''' <summary>
    ''' Writes the file to FilePath.
    ''' </summary>
    ''' <param name="FilePath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveAs(FilePath As String) As Boolean
        ' FilePath is replaced first, so later calls to Save also go to this path.
        MyFilePath = Path.ChangeExtension(FilePath, ".c3d")
        Return Save()
    End Function


    ''' <summary>
    ''' Returns True on success; on failure it returns False, clears IsValid and fills ErrorMessage
    ''' instead of throwing.
    ''' </summary>
    Public Function Save() As Boolean
        Dim F As FileStream = Nothing
        Try
            ' These are set before measuring, DATA_START with a placeholder of the same size, so the
            ' measured size is the size written. Index {0, -1} stores each one as a single scalar.
            ' The frames are written as floats, so the scale is stored negative.
            Me.SetParameterValue("POINT", "DATA_START", CUShort(0), {0, -1})
            ' The USED counts come from the current collections, so items added since loading are
            ' counted.
            Me.SetParameterValue("POINT", "USED", MyTrajectories.Length, {0, -1})
            Me.SetParameterValue("ANALOG", "USED", MyAnalogChannels.Length, {0, -1})
            Me.SetParameterValue("EVENT", "USED", MyEvents.Length, {0, -1})
            Me.SetParameterValue("ANALYSIS", "USED", MyParameters.Length, {0, -1})
            Me.SetParameterValue("POINT", "SCALE", -Math.Abs(MyVideoScale), {0, -1})

            ' The parameter section is written to memory first, only to learn its size.
            Dim ParamData As New MemoryStream()
            ' The same section header the loader parses: the ID word, a next-offset byte and the
            ' processor type byte.
            SaveUInt16(ParamData, MyParamHeaderID)
            ParamData.WriteByte(0) 'not next param offset
            ParamData.WriteByte(84) 'pc windows
            For Each g In MyC3DGroups
                g.Save(ParamData)
            Next
            ' The header fills block 1 and parameters start at block 2, so data follows 1 +
            ' ceil(length / 512) blocks: a 1500-byte section gives 2 + 2 + 1 = 5.
            Dim FirstDataBlockIndex As UInt16 = 2 + ParamData.Length \ 512
            If (ParamData.Length Mod 512) > 0 Then FirstDataBlockIndex += 1

            ' The real value has the same 2-byte type as the placeholder, so the section keeps its
            ' measured size.
            Me.SetParameterValue("POINT", "DATA_START", FirstDataBlockIndex, {0, -1})

            F = File.Create(MyFilePath)
            ' Header fields in the order the loader reads them: bytes 0 and 1, words at offsets 2,
            ' 4, 6 and 8, a zero word at 10, the negated scale at 12, the first data block at 16,
            ' the ratio at 18 and the rate at 20.
            F.WriteByte(MyParamSectionStart)
            F.WriteByte(80)

            SaveUInt16(F, MyTrajectories.Length)
            SaveUInt16(F, MyAnalogToVideoRatio * MyAnalogChannels.Length)
            SaveUInt16(F, MyStartFrame)
            SaveUInt16(F, MyEndFrame)
            SaveUInt16(F, 0)
            ' Negated to agree with the negative POINT:SCALE set above.
            F.Write(BitConverter.GetBytes(-Math.Abs(MyVideoScale)), 0, 4)

            SaveUInt16(F, FirstDataBlockIndex) 'first data blocks
            SaveUInt16(F, MyAnalogToVideoRatio)
            F.Write(BitConverter.GetBytes(MyVideoRate), 0, 4)
            F.Seek(298, SeekOrigin.Begin)
            F.Write(BitConverter.GetBytes(CUShort(&H3039)), 0, 2)
            ' Pads the header to a full 512-byte block.
            Do While F.Length Mod 512 <> 0
                F.WriteByte(0)
            Loop

            SaveUInt16(F, MyParamHeaderID)
            ' The byte holds FirstDataBlockIndex - 2, the number of parameter blocks; when the
            ' index exceeds 255, 0 is written instead.
            If FirstDataBlockIndex > 255 Then
                F.WriteByte(0)
            Else
                F.WriteByte(Convert.ToByte(FirstDataBlockIndex - 2))
            End If
            F.WriteByte(84) 'pc windows
            For Each g In MyC3DGroups
                g.Save(F)
            Next
            ' Pads so the frame data begins exactly at block FirstDataBlockIndex.
            Do While F.Length Mod 512 <> 0
                F.WriteByte(0)
            Loop
            ' Each frame holds every trajectory, then AnalogToVideoRatio rounds of all analog
            ' channels, the layout BytesPerFrame describes.
            For i As Integer = MyStartFrame To MyEndFrame
                For Each T In MyTrajectories
                    T.WriteData(F, i)
                Next
                For ii As Integer = 0 To AnalogToVideoRatio - 1
                    For Each T In MyAnalogChannels
                        T.WriteData(F, i, ii)
                    Next
                Next
            Next
            F.Close()
            Return True
        Catch ex As Exception
            MyFileIsValid = False
            MyErrorMessage = "Error writing C3D file: " & MyFilePath & vbCrLf & vbCrLf & ex.Message
        Finally
            ' A failed save closes the file too, so it is not left locked.
            If F IsNot Nothing Then F.Close()
        End Try
        Return False

    End Function

    Private Function SaveArrayAsXML(ByRef arr As Array, Header As String) As XElement
        Dim x As New XElement(Header)
        ' Records the element count, then lets each item add its own XML.
        x.@Elements = arr.Length
        For ii As Integer = 0 To arr.Length - 1
            CType(arr(ii), C3DBase).AddXML(x)
        Next
        Return x
    End Function

    ''' <summary>
    ''' Returns an XElement with the contents of the C3DFile.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveAsXML() As XElement
        Try
            If MyFileIsValid = False Then
                ' A file that failed to load gives only an INVALID element naming the source.
                Return New XElement(<INVALID SourceC3D=<%= FileName %>/>)
            End If

            ' AnalogRate is the video rate times the analog samples per frame: 100 at a ratio of
            ' 10 gives 1000.
            Dim XMain As New XElement(<XML3D SourceC3D=<%= FileName %>
                                          VideoRate=<%= MyVideoRate %>
                                          AnalogRate=<%= MyVideoRate * MyAnalogToVideoRatio %>
                                          StartFrame=<%= MyStartFrame %>
                                          EndFrame=<%= MyEndFrame %>
                                          IsStatic=<%= MyIsStatic %>><%= "" %></XML3D>)
            XMain.Add(SaveArrayAsXML(MySubjects, "Subjects"))
            XMain.Add(SaveArrayAsXML(MyContexts, "Contexts"))
            XMain.Add(SaveArrayAsXML(MyEvents, "Events"))
            XMain.Add(SaveArrayAsXML(MyTrajectories, "Trajectories"))
            XMain.Add(SaveArrayAsXML(MyAnalogChannels, "AnalogChannels"))
            XMain.Add(SaveArrayAsXML(MyForcePlates, "ForcePlates"))
            XMain.Add(SaveArrayAsXML(MyParameters, "Parameters"))
            ' Only parameters never read through the indexer are written, and a group appears only
            ' when it has at least one such parameter.
            For Each grp In MyC3DGroups
                Dim g1 As New XElement("GROUP")
                g1.@Name = grp.Name
                If String.IsNullOrEmpty(grp.Description) = False Then g1.@Description = grp.Description
                Dim bAtLeastOne As Boolean = False
                For Each par In grp.MyC3DParams
                    If par.Read = False Then
                        par.SaveXML(g1)
                        bAtLeastOne = True
                    End If
                Next
                If bAtLeastOne Then XMain.Add(g1)
            Next

            Return XMain

        Catch ex As Exception
        End Try
        ' Any exception while building gives the same INVALID element.
        Return New XElement(<INVALID SourceC3D=<%= FileName %>/>)

    End Function

    ''' <summary>
    ''' Returns the trajectory corresponding to the given label.
    ''' Will return an invalid trajectory if no such trajectory exists (test via IsValid property).
    ''' </summary>
    ''' <param name="TrajectoryLabel"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTrajectory(TrajectoryLabel As String) As C3DTrajectory
        ' An unknown label returns the shared invalid trajectory instead of Nothing.
        Dim ii As Integer = Array.IndexOf(MyTrajectories, TrajectoryLabel)
        If ii >= 0 Then
            Return MyTrajectories(ii)
        Else
            Return MyInvalidTrajectory
        End If

    End Function
    ''' <summary>
    ''' Out-of-range indexes return the shared invalid trajectory.
    ''' </summary>
    Public Function GetTrajectory(TracjetoryIndex As Integer) As C3DTrajectory
        If TracjetoryIndex >= 0 AndAlso TracjetoryIndex < MyTrajectories.Length Then
            Return MyTrajectories(TracjetoryIndex)
        Else
            Return MyInvalidTrajectory
        End If
    End Function


    ''' <summary>
    ''' Inserts/replaces a trajectory with the given data in the file.
    ''' Only part of the information in the trajectory is saved, to conserve memory.
    ''' </summary>
    ''' <param name="TrajectoryLabel"></param>
    ''' <param name="Unit"></param>
    ''' <param name="startFrame"></param>
    ''' <param name="X"></param>
    ''' <param name="Y"></param>
    ''' <param name="Z"></param>
    ''' <param name="R"></param>
    ''' <remarks></remarks>
    Public Sub SetTrajectory(TrajectoryLabel As String,
                             Unit As String,
                             startFrame As Integer,
                             ByRef X() As Single,
                             ByRef Y() As Single,
                             ByRef Z() As Single,
                             ByRef R() As Single)

        ' An unknown label appends a new slot at the end; the slot number is then split into
        ' blocks of 255, so slot 300 becomes {1, 45}.
        Dim i As Integer = Array.IndexOf(MyTrajectories, TrajectoryLabel)
        If i < 0 Then
            ReDim Preserve MyTrajectories(MyTrajectories.Count)
            i = MyTrajectories.Count - 1
        End If
        Dim ii As Integer() = {0, i}
        While (ii(1) >= 255)
            ii(0) += 1
            ii(1) -= 255
        End While
        ' The arrays start at startFrame. They are placed from StartFrame on, and frames they do not
        ' cover get residual -1 (invalid).
        Dim XYZR()() As Single = {X, Y, Z, R}
        ' Each channel is copied into an array spanning the file's frame range: with the file
        ' starting at frame 100 and startFrame 105, frames 100 to 104 get 0 for X, Y and Z and -1
        ' for R, and frame 105 takes element 0.
        For c As Integer = 0 To 3
            Dim a(MyEndFrame - MyStartFrame) As Single
            For f As Integer = 0 To a.Length - 1
                Dim k As Integer = f + MyStartFrame - startFrame
                a(f) = If(k >= 0 AndAlso k < XYZR(c).Length, XYZR(c)(k), If(c = 3, -1.0F, 0.0F))
            Next
            XYZR(c) = a
        Next
        ' A new trajectory object replaces anything already in that slot.
        MyTrajectories(i) = New C3DTrajectory(TrajectoryLabel, Unit, ii, Me, XYZR(0), XYZR(1), XYZR(2), XYZR(3))

    End Sub

    ''' <summary>
    ''' Returns a C3DSubject that corresponds to the given Subject Name.
    ''' Will return an invalid subject if no such subject exists (test via IsValid property).
    ''' </summary>
    ''' <param name="SubjectName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSubject(SubjectName As String) As C3DSubject
        ' An unknown name returns the shared invalid subject.
        Dim ii As Integer = Array.IndexOf(MySubjects, SubjectName)
        If ii >= 0 Then
            Return MySubjects(ii)
        Else
            Return MyInvalidSubject
        End If
    End Function

    ''' <summary>
    ''' Out-of-range indexes return the shared invalid subject.
    ''' </summary>
    Public Function GetSubject(index As Integer) As C3DSubject
        If index >= 0 AndAlso index < MySubjects.Length Then
            Return MySubjects(index)
        Else
            Return MyInvalidSubject
        End If
    End Function

    ''' <summary>
    ''' An unknown name returns the shared invalid context.
    ''' </summary>
    Public Function GetContext(ContextName As String) As C3DContext
        Dim ii As Integer = Array.IndexOf(MyContexts, ContextName)
        If ii >= 0 Then
            Return MyContexts(ii)
        Else
            Return MyInvalidContext
        End If

    End Function

    ''' <summary>
    ''' An unknown label returns the shared invalid channel; the index overload below does the same
    ''' for out-of-range indexes.
    ''' </summary>
    Public Function GetAnalogChannel(ChannelLabel As String) As C3DAnalogChannel
        Dim ii As Integer = Array.IndexOf(MyAnalogChannels, ChannelLabel)
        If ii >= 0 Then
            Return MyAnalogChannels(ii)
        Else
            Return MyInvalidAnalogChannel
        End If
    End Function
    Public Function GetAnalogChannel(ChannelIndex As Integer) As C3DAnalogChannel
        If ChannelIndex >= 0 AndAlso ChannelIndex < MyAnalogChannels.Length Then
            Return MyAnalogChannels(ChannelIndex)
        Else
            Return MyInvalidAnalogChannel
        End If
    End Function

    ''' <summary>
    ''' Out-of-range indexes return the shared invalid force plate.
    ''' </summary>
    Public Function GetForceplate(index As Integer) As C3DForcePlate
        If index >= 0 AndAlso index < MyForcePlates.Length Then
            Return MyForcePlates(index)
        Else
            Return MyInvalidForceplate
        End If

    End Function

    ''' <summary>
    ''' Returns the first type group containing the label, or Nothing when none does.
    ''' </summary>
    Public Function GetTypeGroup(TrajectoryLabel As String) As C3DTypeGroup
        For i As Integer = 0 To MyTypeGroups.Length - 1
            If MyTypeGroups(i).Contains(TrajectoryLabel) Then Return MyTypeGroups(i)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A known unit with no type group yet gets a new one, built from its position in
    ''' C3DConstants.C3D_TYPEGROUPS_UNITS and kept; an unknown unit gives Nothing.
    ''' </summary>
    Public Function GetTypeGroupFromUnit(Unit As String) As C3DTypeGroup
        For i As Integer = 0 To MyTypeGroups.Length - 1
            If MyTypeGroups(i).Unit = Unit Then Return MyTypeGroups(i)
        Next
        Dim n As Integer = Array.IndexOf(C3DConstants.C3D_TYPEGROUPS_UNITS, Unit)
        If n < 0 Then
            Return Nothing
        Else
            ReDim Preserve MyTypeGroups(MyTypeGroups.Length)
            MyTypeGroups(MyTypeGroups.Length - 1) = New C3DTypeGroup(n, Me)
            Return MyTypeGroups(MyTypeGroups.Length - 1)
        End If


    End Function

    ''' <summary>
    ''' Unlike the other getters, an out-of-range index gives Nothing instead of a placeholder.
    ''' </summary>
    Public Function GetEvent(index As Integer) As C3DEvent
        If index >= 0 AndAlso index < MyEvents.Length Then
            Return MyEvents(index)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' An event already present is rejected with False; otherwise it is added and the array is
    ''' sorted again, so indexes used with GetEvent can shift after an add.
    ''' </summary>
    Public Function AddEvent(ev As C3DAddEvent) As Boolean
        If Array.IndexOf(MyEvents, ev) >= 0 Then Return False
        ReDim Preserve MyEvents(MyEvents.Length)
        MyEvents(MyEvents.Length - 1) = New C3DEvent(Me, ev)
        Array.Sort(MyEvents)
        Return True
    End Function


    ''' <summary>
    ''' An unknown parameter is appended; in both cases its unit and value are overwritten from p.
    ''' </summary>
    Public Sub SetParameter(p As C3DParamTransferClass)
        Dim i As Integer = Array.IndexOf(MyParameters, p)
        If i < 0 Then
            i = MyParameters.Length
            ReDim Preserve MyParameters(i)
            MyParameters(i) = New C3DParameter(Me, p)
        End If
        MyParameters(i).Unit = p.Unit
        MyParameters(i).Value = p.Value
    End Sub

    ''' <summary>
    ''' Finds the parameter with a probe object carrying the name and subject, and returns a new
    ''' transfer object built from its fields, or Nothing when none matches.
    ''' </summary>
    Public Function GetParameter(name As String, subject As String) As C3DParamTransferClass
        Dim i As Integer = Array.IndexOf(MyParameters, New C3DParamTransferClass(name, subject, "", 0.0F))
        If i < 0 Then
            Return Nothing
        Else
            Return New C3DParamTransferClass(MyParameters(i).Name, MyParameters(i).Subject.Name, MyParameters(i).Unit, MyParameters(i).Value)
        End If
    End Function

    ''' <summary>
    ''' Names come back in MyParameters order; an unknown subject gives an empty array.
    ''' </summary>
    Public Function GetParameterNames(subject As String) As String()
        Dim s As String() = New String() {}
        For Each par In MyParameters
            If par.Subject.Name = subject Then
                ReDim Preserve s(s.Length)
                s(s.Length - 1) = par.Name
            End If
        Next
        Return s
    End Function

    ''' <summary>
    ''' Times come back in the sorted order of MyEvents; the array is sized for every event and
    ''' trimmed to the matches, so no match gives an empty array.
    ''' </summary>
    Public Function GetEvents(context As String, label As String) As Single()
        Dim arr(0 To MyEvents.Length - 1) As Single
        Dim i As Integer = 0
        For j As Integer = 0 To MyEvents.Length - 1
            If MyEvents(j).Context.Name = context AndAlso MyEvents(j).Label = label Then
                arr(i) = MyEvents(j).Time
                i += 1
            End If
        Next
        ReDim Preserve arr(i - 1)
        Return arr
    End Function

    ''' <summary>
    ''' Returns an array Nx2 of matching event pairs with names given by start and end.
    ''' </summary>
    ''' <param name="startContext"></param>
    ''' <param name="startLabel"></param>
    ''' <param name="endContext"></param>
    ''' <param name="endLabel"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEventPairs(startContext As String, startLabel As String, endContext As String, endLabel As String) As Single(,)
        ' Walks the sorted events: each start event opens a pair, and the next matching end event
        ' closes it, skipping anything in between, including further start events. Starts at 1.0
        ' and 3.0 with ends at 2.0 and 4.0 give {1, 2} and {3, 4}; a start with no later end is
        ' dropped.
        Dim arr(0 To MyEvents.Length - 1, 0 To 1) As Single
        Dim i, ii As Integer
        i = 0
        ii = 0
        While i < MyEvents.Length
            If MyEvents(i).Context.Name = startContext AndAlso MyEvents(i).Label = startLabel Then
                arr(ii, 0) = MyEvents(i).Time
                i += 1
                While i < MyEvents.Length
                    If MyEvents(i).Context.Name = endContext AndAlso MyEvents(i).Label = endLabel Then
                        arr(ii, 1) = MyEvents(i).Time
                        ii += 1
                        ' When start and end name the same event, each match closes the current
                        ' pair and opens the next, so events at 1, 2 and 3 give {1, 2} and {2, 3};
                        ' the inner loop then runs to the last event.
                        If startContext = endContext AndAlso startLabel = endLabel Then
                            arr(ii, 0) = MyEvents(i).Time
                        Else
                            Exit While
                        End If
                    End If
                    i += 1
                End While
            End If
            i += 1
        End While
        ' Only the ii completed pairs are copied out; a pair left open in arr is discarded.
        Dim result(0 To ii - 1, 0 To 1) As Single
        For k As Integer = 0 To ii - 1
            result(k, 0) = arr(k, 0)
            result(k, 1) = arr(k, 1)
        Next
        Return result
    End Function


End Class

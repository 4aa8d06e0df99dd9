''' <summary>
''' Reads a model's metadata from a map stream: it finds the tag entry, parses the fixed-layout
''' model header, then walks the header's table of 84-byte geometry records and, for each record
''' that has submeshes, reads a run of 104-byte submesh headers. Every Read method takes its fields
''' in file order from a shared BinaryReader, so the caller seeks first and calls the reads in
''' layout order. Stored table offsets go through UMath with the map's intMagic before being used as
''' seek positions, and counts are checked against the stream length before arrays are sized.
''' LoadSubMeshes then shifts each submesh's index and vertex-reference offsets by m_IndexOffset and
''' m_VertexOffset, so those fields must be set before SaveRaw runs. The arrays are filled from
''' index 1, leaving slot 0 empty.
''' </summary>
Public Class ModelLib
    ''''''''''''''''''''''''''''
    ' STRUCTS
    Public Structure CHUNK
        Public count As Integer
        Public offset As UInt32
        Public unknown As UInt32
        ''' <summary>
        ''' Consumes exactly 12 bytes (three 4-byte values), so a header's CHUNK fields must be read
        ''' in the order they sit in the file.
        ''' </summary>
        Public Sub Read(ByRef br As System.IO.BinaryReader)
            count = br.ReadInt32
            offset = br.ReadUInt32
            unknown = br.ReadUInt32
        End Sub
    End Structure
    Public Structure STRUCT_MODEL_HEADER
        Dim zero1 As UInt32
        Dim unknown1a As UInt32
        Dim offset1 As UInt32
        Dim offset2 As UInt32
        Dim offset3 As UInt32
        Dim offset4 As UInt32
        Dim offset5 As UInt32
        Dim unknown2() As Int16
        Dim unknown1b() As UInt32
        Dim uScale As Single
        Dim vScale As Single
        Dim unknown3() As UInt32
        Dim AttachmentPoints As CHUNK
        Dim Bones As CHUNK
        Dim Models As CHUNK
        Dim Submeshes As CHUNK
        Dim Shaders As CHUNK
        ''' <summary>
        ''' Consumes 108 bytes in total: seven UInt32 (28 bytes), six Int16 (12), two Single (8),
        ''' then five 12-byte CHUNK tables (60).
        ''' </summary>
        Public Sub Read(ByRef br As System.IO.BinaryReader)
            zero1 = br.ReadUInt32
            unknown1a = br.ReadUInt32
            offset1 = br.ReadUInt32
            offset2 = br.ReadUInt32
            offset3 = br.ReadUInt32
            offset4 = br.ReadUInt32
            offset5 = br.ReadUInt32
            'unknown
            ReDim unknown2(6)
            Dim x As Integer
            ' ReDim(6) gives indices 0 to 6, and the loop fills only 1 to 6, so six Int16 values
            ' (12 bytes) are read and slot 0 stays zero.
            For x = 1 To 6
                unknown2(x) = br.ReadInt16()
            Next x
            uScale = br.ReadSingle
            vScale = br.ReadSingle
            ' The order of these five reads fixes which table each CHUNK describes; SaveRaw uses
            ' only Submeshes.
            AttachmentPoints.Read(br)
            Bones.Read(br)
            Models.Read(br)
            Submeshes.Read(br)
            Shaders.Read(br)

        End Sub
    End Structure
    Public Structure STRUCT_MODEL_GEOMETRY_HEADER
        Dim unknown() As UInt32
        Dim SubmeshHeaders As CHUNK
        ''' <summary>
        ''' Reads 48 bytes: nine UInt32 into slots 1 to 9, then the SubmeshHeaders CHUNK. SaveRaw
        ''' seeks to each record 84 bytes apart, so the unread remainder of each record is skipped
        ''' by that seek.
        ''' </summary>
        Public Sub Read(ByRef br As System.IO.BinaryReader)
            ReDim unknown(9)
            Dim x As Integer
            For x = 1 To 9
                unknown(x) = br.ReadUInt32
            Next x
            SubmeshHeaders.Read(br)
        End Sub
    End Structure
    Public Structure STRUCT_MODEL_SUBMESH_HEADER
        Dim unknown1 As UInt32
        Dim ShaderIndex As Int16
        Dim unknown3 As Int16
        Dim unknown4a As UInt32
        Dim unknown4b() As Single
        Dim unknown4c As UInt32
        Dim unknown4d() As UInt32

        Dim unknown5a() As UInt32
        Dim SubObjectCount As UInt32
        Dim unknown5b() As UInt32
        Dim IndexCount As Int32
        Dim IndexOffset As UInt32
        Dim IndexOffset2 As UInt32
        Dim count2 As Integer
        Dim VertexCount As Integer
        Dim zero1 As UInt32
        Dim RawOffsetBehavior As UInt32
        Dim VertexRefOffset As UInt32
        ''' <summary>
        ''' Consumes exactly 104 bytes (12 + 8 + 4 + 8 + 16 + 4 + 20 + 32). SaveRaw checks counts
        ''' against that same size and reads the headers back to back without seeking, so the field
        ''' list must keep that total.
        ''' </summary>
        Public Sub Read(ByRef br As System.IO.BinaryReader)
            unknown1 = br.ReadUInt32
            ShaderIndex = br.ReadInt16
            unknown3 = br.ReadInt16
            unknown4a = br.ReadUInt32
            ' As in the other readers, each array is sized one larger than the count read, and
            ' slot 0 is never filled.
            ReDim unknown4b(2)
            Dim x As Integer
            For x = 1 To 2
                unknown4b(x) = br.ReadSingle
            Next x
            unknown4c = br.ReadUInt32
            ReDim unknown4d(2)
            For x = 1 To 2
                unknown4d(x) = br.ReadUInt32
            Next x
            ReDim unknown5a(4)
            For x = 1 To 4
                unknown5a(x) = br.ReadUInt32
            Next x
            SubObjectCount = br.ReadUInt32
            ReDim unknown5b(5)
            For x = 1 To 5
                unknown5b(x) = br.ReadUInt32
            Next x
            ' LoadSubMeshes later adds m_IndexOffset to IndexOffset and m_VertexOffset to
            ' VertexRefOffset. The other offsets are kept as read.
            IndexCount = br.ReadInt32
            IndexOffset = br.ReadUInt32
            IndexOffset2 = br.ReadUInt32
            count2 = br.ReadInt32
            VertexCount = br.ReadInt32
            zero1 = br.ReadUInt32
            RawOffsetBehavior = br.ReadUInt32
            VertexRefOffset = br.ReadUInt32

        End Sub
    End Structure
    Public Structure STRUCT_MODEL_CHUNK2
        Dim unknown1 As UInt32
        Dim unknown2 As UInt32
        Dim unknown3() As UInt32
        Dim chunk1 As CHUNK
        Dim name As String
        Dim unknown4() As UInt32
        Dim chunk2 As CHUNK
        Dim name2 As String
    End Structure
    Public Structure STRUCT_PC_MODEL_BONE
        Dim name() As Char
        Dim unknown1() As Int16
        Dim unknown2() As Single
    End Structure
    Public Structure STRUCT_MODEL_COMPRESSED_VERT
        Dim coord() As Single
        Dim unknown1() As Int16
    End Structure
    Public Structure STRUCT_MODEL_UV
        Dim u As Single
        Dim v As Single
    End Structure
    Public Structure STRUCT_MODEL_VERT_REFERENCE
        Dim unknown() As UInt32
    End Structure
    Public Structure STRUCT_XBOX_MODEL_VERTEX
        Dim unknown() As UInt32
    End Structure
    Public Structure STRUCT_SHADER_DESCRIPTION
        Dim tag As UInt32
        Dim namePtr As UInt32
        Dim zero As UInt32
        Dim Shader_TagID As UInt32
        Dim unknown() As UInt32
    End Structure
    ''' <summary>
    ''' Groups one geometry record with its submesh headers. SaveRaw fills header and Submeshes and
    ''' sizes CmpVert and Index to the submesh count plus one.
    ''' </summary>
    Public Structure STRUCT_MODEL_SUBMESH_INFO
        Dim header As STRUCT_MODEL_GEOMETRY_HEADER
        Dim Submeshes() As STRUCT_MODEL_SUBMESH_HEADER
        Dim CmpVert() As STRUCT_MODEL_COMPRESSED_VERT
        Dim TexVert() As STRUCT_MODEL_UV
        Dim Index() As UInt16

    End Structure
    'END STRUCTS

    Public modelHeader As STRUCT_MODEL_HEADER
    Public modelBones As STRUCT_PC_MODEL_BONE
    ''' <summary>
    ''' SaveRaw fills a local array with this same name, which hides this field inside that method.
    ''' </summary>
    Public modelSubmeshInfo As STRUCT_MODEL_SUBMESH_INFO

    ''' <summary>
    ''' Both offsets default to zero unless assigned before SaveRaw. LoadSubMeshes adds them to
    ''' every submesh it processes.
    ''' </summary>
    Public m_IndexOffset As Integer
    Public m_VertexOffset As Integer
    Public Function SaveRaw(ByRef map As HaloMap.Map, ByVal intID As Integer, ByVal strFilename As String)
        Dim br As System.IO.BinaryReader
        Dim modelSubmeshInfo() As STRUCT_MODEL_SUBMESH_INFO
        ' Drops the last five characters and appends ".xml", so "a.abcd" becomes "a.xml". A name
        ' shorter than five characters gives Mid a negative length, and Mid throws.
        Dim strTempFile As String = Mid(strFilename, 1, strFilename.Length - 5) & ".xml" 'remove the extension
        Dim xDoc As New Xml.XmlDocument
        xDoc.Load(strTempFile)
        br = New System.IO.BinaryReader(map.fs)
        intID = map.LocateByID(intID)

        ' The reader takes the map's stream as it is and seeks to the tag's metadata before the
        ' header is read from there.
        br.BaseStream.Seek(map.indexItem(intID).magic_metadata_offset, IO.SeekOrigin.Begin)

        modelHeader.Read(br)
        ' Rejects a negative or oversized count before it is used to size an array.
        CheckRecordCount(modelHeader.Submeshes.count, 84, br.BaseStream)
        Dim modelCount As Integer = modelHeader.Submeshes.count
        ' The array is sized count + 1 so that nodes 1 to count can be stored directly.
        ReDim modelSubmeshInfo(modelCount)
        ' The result is used below as an absolute stream position, so this conversion must happen
        ' before any seek into the table.
        modelHeader.Submeshes.offset = HMTLib.HMTUtility.UMath(HMTLib.HMTUtility.OperandEnum.Subtract, modelHeader.Submeshes.offset, map.intMagic)

        For currentNode As Integer = 1 To modelHeader.Submeshes.count
            'Load the mesh header
            br.BaseStream.Seek(modelHeader.Submeshes.offset + ((currentNode - 1) * 84), IO.SeekOrigin.Begin)
            modelSubmeshInfo(currentNode).header.Read(br)

            'If the mesh has data
            If modelSubmeshInfo(currentNode).header.SubmeshHeaders.count > 0 Then
                ' The count is multiplied as a Long, so 10 records of 104 bytes need 1040 bytes of
                ' stream. A count of zero passes but never reaches here because of the If above.
                CheckRecordCount(modelSubmeshInfo(currentNode).header.SubmeshHeaders.count, 104, br.BaseStream)
                ReDim modelSubmeshInfo(currentNode).CmpVert(modelSubmeshInfo(currentNode).header.SubmeshHeaders.count)
                ReDim modelSubmeshInfo(currentNode).Index(modelSubmeshInfo(currentNode).header.SubmeshHeaders.count)
                modelSubmeshInfo(currentNode).header.SubmeshHeaders.offset = HMTLib.HMTUtility.UMath(HMTLib.HMTUtility.OperandEnum.Subtract, modelSubmeshInfo(currentNode).header.SubmeshHeaders.offset, map.intMagic)
                ReDim modelSubmeshInfo(currentNode).Submeshes(modelSubmeshInfo(currentNode).header.SubmeshHeaders.count)
                ' Only one seek is made; each following Read starts where the previous 104-byte
                ' header ended.
                br.BaseStream.Seek(modelSubmeshInfo(currentNode).header.SubmeshHeaders.offset, IO.SeekOrigin.Begin)
                For x As Integer = 1 To modelSubmeshInfo(currentNode).header.SubmeshHeaders.count
                    modelSubmeshInfo(currentNode).Submeshes(x).Read(br)

                Next x
                ' The element is passed ByRef, so the offset changes land in this array entry.
                Me.LoadSubMeshes(modelSubmeshInfo(currentNode))
            End If
        Next currentNode

    End Function
    ''' <summary>
    ''' Fails only on an impossible size. A count that fits still says nothing about whether the
    ''' stream holds the data at the given offset.
    ''' </summary>
    Private Shared Sub CheckRecordCount(ByVal count As Integer, ByVal recordSize As Long, ByVal stream As System.IO.Stream)
        If count < 0 OrElse count * recordSize > stream.Length Then
            Throw New System.IO.InvalidDataException("Record count " & count & " does not fit in the map file.")
        End If
    End Sub
    ''' <summary>
    ''' Each call adds the offsets again, so it must run once for each freshly read mesh. It walks
    ''' SubmeshHeaders.count entries and expects Submeshes to be sized to at least that count.
    ''' </summary>
    Public Sub LoadSubMeshes(ByRef pMesh As STRUCT_MODEL_SUBMESH_INFO)
        For x As Integer = 1 To pMesh.header.SubmeshHeaders.count
            'fix index offsets 
            pMesh.Submeshes(x).IndexOffset = HMTLib.HMTUtility.UMath(HMTLib.HMTUtility.OperandEnum.Add, pMesh.Submeshes(x).IndexOffset, m_IndexOffset)
            pMesh.Submeshes(x).VertexRefOffset = HMTLib.HMTUtility.UMath(HMTLib.HMTUtility.OperandEnum.Add, pMesh.Submeshes(x).VertexRefOffset, m_VertexOffset)

            If pMesh.Submeshes(x).VertexCount > 0 Then

            End If
        Next x
    End Sub
End Class

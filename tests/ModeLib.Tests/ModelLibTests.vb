''' <summary>
''' Tests ModelLib against built inputs. WriteMap lays out a small map in the byte positions
''' HaloMap.Map reads, and NewRecord with Put builds &amp;HFF-filled buffers with fields placed at
''' fixed offsets. The tests check the model header SaveRaw parses, with pointers returned minus the
''' map magic; LoadSubMeshes' wrapping shift; and where each record's Read finds its fields and
''' stops.
''' </summary>
Public Class ModelLibTests
    ' A buffer of &HFF bytes, so that a field read from the wrong place shows
    Private Shared Function NewRecord(ByVal intLength As Integer) As System.IO.BinaryWriter
        Dim bw As New System.IO.BinaryWriter(New System.IO.MemoryStream())
        bw.Write(Enumerable.Repeat(CByte(&HFF), intLength).ToArray())
        Return bw
    End Function

    Private Shared Sub Put(ByVal bw As System.IO.BinaryWriter, ByVal intOffset As Integer, ParamArray values() As Object)
        bw.Seek(intOffset, IO.SeekOrigin.Begin)
        For Each value As Object In values
            ' Late binding picks the Write overload by runtime type, so an Integer or Single takes
            ' four bytes and a Short two.
            bw.Write(value)
        Next
    End Sub

    ' A map in the layout HaloMap.Map reads: the index at &H20, two tags, the model tag's
    ' metadata at &H88, one submesh record at &HF4, then the geometry record at &H15C, last in the file
    Private Shared Function WriteMap(ByVal intSubmeshCount As Integer) As String
        Const intMagic As Integer = &H40000000
        Dim bw As System.IO.BinaryWriter = NewRecord(&H1B0)
        Put(bw, &H10, &H20)
        ' Map derives its magic as this value minus (&H20 + 40), which gives back &H40000000, so
        ' the pointers below are written as intMagic plus the wanted file offset.
        Put(bw, &H20, intMagic + &H48)
        Put(bw, &H2C, 2)
        Put(bw, &H48 + &HC, &HE1F00001)
        ' This is the second tag entry at &H68: its ID sits at +&HC, then comes a skipped word,
        ' then the metadata pointer that Map turns into &H88.
        Put(bw, &H68 + &HC, &HE1F00002, 0, intMagic + &H88)
        ' From &HB0 come the u and v scales, then five 12-byte chunks for attachment points,
        ' bones, models, submeshes and shaders; only the submesh chunk holds a pointer, aimed at
        ' the geometry record.
        Put(bw, &H88 + 40, 1.5F, 2.25F, 4, 0, 0, 5, 0, 0, 6, 0, 0, 1, intMagic + &H15C, 0, 7, 0, 0)
        ' The 104-byte submesh record at &HF4 ends exactly at &H15C.
        Put(bw, &H15C + 36, intSubmeshCount, intMagic + &HF4, 0)
        Dim strFilename As String = System.IO.Path.GetTempFileName()
        System.IO.File.WriteAllBytes(strFilename, CType(bw.BaseStream, System.IO.MemoryStream).ToArray())
        Return strFilename
    End Function

    <Fact>
    Public Sub SaveRawReadsTheModelTag()
        Dim strMesh As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName() & ".mesh")
        Dim objModel As New ModelLib
        Assert.Throws(Of System.IO.FileNotFoundException)(Sub() objModel.SaveRaw(Nothing, &HE1F00002, strMesh))
        System.IO.File.WriteAllText(System.IO.Path.ChangeExtension(strMesh, ".xml"), "<model/>")

        Dim map As New HaloMap.Map(WriteMap(1))
        objModel.SaveRaw(map, &HE1F00002, strMesh)
        Assert.Equal(1.5F, objModel.modelHeader.uScale)
        Assert.Equal(2.25F, objModel.modelHeader.vScale)
        Assert.Equal(4, objModel.modelHeader.AttachmentPoints.count)
        Assert.Equal(5, objModel.modelHeader.Bones.count)
        Assert.Equal(6, objModel.modelHeader.Models.count)
        Assert.Equal(1, objModel.modelHeader.Submeshes.count)
        Assert.Equal(7, objModel.modelHeader.Shaders.count)
        Assert.Equal(&H15CUI, objModel.modelHeader.Submeshes.offset)
        Assert.Throws(Of IndexOutOfRangeException)(Sub() objModel.SaveRaw(map, &HE1F00009, strMesh))

        ' A count of 100000 records at 104 bytes each would run far past the &H1B0-byte file.
        Dim badMap As New HaloMap.Map(WriteMap(100000))
        Assert.Throws(Of System.IO.InvalidDataException)(Sub() objModel.SaveRaw(badMap, &HE1F00002, strMesh))
    End Sub

    <Fact>
    Public Sub LoadSubMeshesShiftsEachSubmeshOnceWrapping()
        Dim objModel As New ModelLib
        objModel.m_IndexOffset = -&H10
        objModel.m_VertexOffset = &H20
        Dim pMesh As New ModelLib.STRUCT_MODEL_SUBMESH_INFO
        pMesh.header.SubmeshHeaders.count = 2
        ReDim pMesh.Submeshes(2)
        pMesh.Submeshes(1).IndexOffset = &H100
        pMesh.Submeshes(1).VertexRefOffset = &HFFFFFFF0UI
        pMesh.Submeshes(2).IndexOffset = 5
        pMesh.Submeshes(2).VertexRefOffset = &H200
        ' Each offset shifts once and wraps: &H100 - &H10 = &HF0, &HFFFFFFF0 + &H20 = &H10, 5 -
        ' &H10 = &HFFFFFFF5.
        objModel.LoadSubMeshes(pMesh)
        Assert.Equal(&HF0UI, pMesh.Submeshes(1).IndexOffset)
        Assert.Equal(&H10UI, pMesh.Submeshes(1).VertexRefOffset)
        Assert.Equal(&HFFFFFFF5UI, pMesh.Submeshes(2).IndexOffset)
        Assert.Equal(&H220UI, pMesh.Submeshes(2).VertexRefOffset)
    End Sub

    <Fact>
    Public Sub RecordReadsTakeTheirFieldsWhereTheRecordPutsThem()
        Dim bw As System.IO.BinaryWriter = NewRecord(110)
        Put(bw, 4, CShort(7))
        Put(bw, 72, 36, &H700UI)
        Put(bw, 88, 16)
        Put(bw, 100, &H1400UI)
        bw.BaseStream.Seek(0, IO.SeekOrigin.Begin)
        Dim br As New System.IO.BinaryReader(bw.BaseStream)
        Dim header As New ModelLib.STRUCT_MODEL_SUBMESH_HEADER
        header.Read(br)
        Assert.Equal(104L, br.BaseStream.Position)
        Assert.Equal(7S, header.ShaderIndex)
        Assert.Equal(36, header.IndexCount)
        Assert.Equal(&H700UI, header.IndexOffset)
        Assert.Equal(16, header.VertexCount)
        Assert.Equal(&H1400UI, header.VertexRefOffset)

        Dim geometry As New ModelLib.STRUCT_MODEL_GEOMETRY_HEADER
        ' The same buffer is reused; overwriting bytes 36 to 43 is harmless once the header checks
        ' are done.
        Put(bw, 36, 3, &H800UI)
        bw.BaseStream.Seek(0, IO.SeekOrigin.Begin)
        geometry.Read(br)
        Assert.Equal(48L, br.BaseStream.Position)
        Assert.Equal(3, geometry.SubmeshHeaders.count)
        Assert.Equal(&H800UI, geometry.SubmeshHeaders.offset)
    End Sub
End Class

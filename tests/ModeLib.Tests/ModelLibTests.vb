Imports Xunit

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
            bw.Write(value)
        Next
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
        objModel.LoadSubMeshes(pMesh)
        Assert.Equal(&HF0UI, pMesh.Submeshes(1).IndexOffset)
        Assert.Equal(&H10UI, pMesh.Submeshes(1).VertexRefOffset)
        Assert.Equal(&HFFFFFFF5UI, pMesh.Submeshes(2).IndexOffset)
        Assert.Equal(&H220UI, pMesh.Submeshes(2).VertexRefOffset)
    End Sub

    <Fact>
    Public Sub SubmeshHeaderReadTakesItsFieldsFrom104Bytes()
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
    End Sub
End Class

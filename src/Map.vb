Namespace HaloMap
    ''' <summary>
    ''' Opens a map file read-only and reads its tag index; fs stays open for the caller's reads.
    ''' </summary>
    Public Class Map
        Public Structure INDEX_ITEM
            Dim intID As Integer
            Dim magic_metadata_offset As UInt32
        End Structure

        Public fs As System.IO.Stream
        Public intMagic As Integer
        Public indexItem() As INDEX_ITEM

        Public Sub New(ByVal strFilename As String)
            fs = New System.IO.FileStream(strFilename, IO.FileMode.Open, IO.FileAccess.Read)
            Dim br As New System.IO.BinaryReader(fs)
            br.BaseStream.Seek(&H10, IO.SeekOrigin.Begin)
            Dim indexOffset As UInt32 = br.ReadUInt32
            ' 40-byte index header: primary magic at +0x00, tag count at +0x0C
            br.BaseStream.Seek(indexOffset, IO.SeekOrigin.Begin)
            Dim primaryMagic As UInt32 = br.ReadUInt32
            br.BaseStream.Seek(indexOffset + &HC, IO.SeekOrigin.Begin)
            Dim tagCount As Integer = br.ReadInt32
            intMagic = HMTLib.HMTUtility.UMath(HMTLib.HMTUtility.OperandEnum.Subtract, primaryMagic, indexOffset + 40)
            ' 32-byte tag entries follow: tag ID at +0x0C, metadata pointer at +0x14
            ReDim indexItem(tagCount)
            Dim x As Integer
            For x = 1 To tagCount
                br.BaseStream.Seek(indexOffset + 40 + ((x - 1) * 32) + &HC, IO.SeekOrigin.Begin)
                indexItem(x).intID = br.ReadInt32
                br.ReadUInt32()
                indexItem(x).magic_metadata_offset = HMTLib.HMTUtility.UMath(HMTLib.HMTUtility.OperandEnum.Subtract, br.ReadUInt32, intMagic)
            Next x
        End Sub

        Public Function LocateByID(ByVal intID As Integer) As Integer
            Dim x As Integer
            For x = 1 To indexItem.Length - 1
                If indexItem(x).intID = intID Then Return x
            Next x
            Return -1
        End Function
    End Class
End Namespace

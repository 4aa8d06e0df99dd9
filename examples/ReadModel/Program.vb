' Reads a model tag from a map: ReadModel MAPFILE TAGID(hex) MESHFILE
Module Program
    Sub Main(ByVal args() As String)
        Dim map As New HaloMap.Map(args(0))
        Dim objModel As New ModelLib
        ' The tag ID argument is hex, so E1F00002 parses to &HE1F00002; SaveRaw fills modelHeader,
        ' which the lines below print.
        objModel.SaveRaw(map, System.Convert.ToInt32(args(1), 16), args(2))
        With objModel.modelHeader
            Console.WriteLine("uScale " & .uScale & ", vScale " & .vScale)
            Console.WriteLine("chunk counts " & .AttachmentPoints.count & ", " & .Bones.count & ", " & .Models.count & ", " & .Submeshes.count & ", " & .Shaders.count)
            Console.WriteLine("geometry offset &H" & Hex(.Submeshes.offset))
        End With
        ' Map leaves its file stream open, so it is closed here.
        map.fs.Close()
    End Sub
End Module

Imports System.IO
Imports GALMEZA.ExifExtractor

' Part 009's EXIF extractor, as 004's Synchroniser365 and 013's ObjectFacade call it: the tags of a
' small JPEG made here, named and valued from part 009's resources.
Public Class ExifTests

    ' A TIFF/EXIF block (little-endian): IFD0 with Make, Orientation and the EXIF IFD pointer; the EXIF
    ' IFD with FNumber, ExposureProgram and Flash.
    Private Shared Function ExifBlock() As Byte()
        Dim ms As New MemoryStream()
        Dim w As New BinaryWriter(ms)
        Dim make = Text.Encoding.ASCII.GetBytes("Galmeza" & ChrW(0))
        w.Write(New Byte() {&H49, &H49, &H2A, 0}) : w.Write(8UI)
        ' IFD0 at 8: 3 entries (2 + 3*12 + 4 = 42) -> next data at 50
        w.Write(CUShort(3))
        w.Write(CUShort(&H10F)) : w.Write(CUShort(2)) : w.Write(CUInt(make.Length)) : w.Write(50UI)
        w.Write(CUShort(&H112)) : w.Write(CUShort(3)) : w.Write(1UI) : w.Write(CUShort(1)) : w.Write(CUShort(0))
        w.Write(CUShort(&H8769)) : w.Write(CUShort(4)) : w.Write(1UI) : w.Write(58UI)
        w.Write(0UI)
        w.Write(make)                                   ' 50..57
        ' EXIF IFD at 58: 3 entries (2 + 36 + 4 = 42) -> rational at 100
        w.Write(CUShort(3))
        w.Write(CUShort(&H829D)) : w.Write(CUShort(5)) : w.Write(1UI) : w.Write(100UI)
        w.Write(CUShort(&H8822)) : w.Write(CUShort(3)) : w.Write(1UI) : w.Write(CUShort(3)) : w.Write(CUShort(0))
        w.Write(CUShort(&H9209)) : w.Write(CUShort(3)) : w.Write(1UI) : w.Write(CUShort(&H19)) : w.Write(CUShort(0))
        w.Write(0UI)
        w.Write(28UI) : w.Write(10UI)
        Return ms.ToArray()
    End Function

    Friend Shared Function JpegWithExif() As MemoryStream
        Dim tiff = ExifBlock()
        Dim app1 As New MemoryStream()
        Dim header = Text.Encoding.ASCII.GetBytes("Exif" & ChrW(0) & ChrW(0))
        Dim length = 2 + header.Length + tiff.Length
        app1.Write(New Byte() {&HFF, &HE1, CByte(length >> 8), CByte(length And &HFF)}, 0, 4)
        app1.Write(header, 0, header.Length)
        app1.Write(tiff, 0, tiff.Length)
        ' SOI, APP1 (Exif), EOI: enough for a metadata reader.
        Dim jpeg As New MemoryStream()
        jpeg.Write(New Byte() {&HFF, &HD8}, 0, 2)
        app1.WriteTo(jpeg)
        jpeg.Write(New Byte() {&HFF, &HD9}, 0, 2)
        jpeg.Position = 0
        Return jpeg
    End Function

    <Fact>
    Public Sub GetPictureTags_NamesAndValuesComeFromTheResources()
        Dim tags = ExifTagExtractor.GetPictureTags(JpegWithExif())

        Dim make = tags.Single(Function(t) t.Id = &H10F)
        Assert.Equal("Galmeza", make.Value)
        Assert.Equal("Fabricant de l'appareil", make.Name)
        Assert.Equal("Fabricant de l'appareil qui a produit l'image.", make.Description)
        Assert.Equal("Haut gauche", tags.Single(Function(t) t.Id = &H112).Value)
        Assert.Equal("Priorité à l'ouverture", tags.Single(Function(t) t.Id = &H8822).Value)
        Assert.Equal("Flash déclenché, mode automatique", tags.Single(Function(t) t.Id = &H9209).Value)
        Assert.Equal("f/2.8", tags.Single(Function(t) t.Id = &H829D).Value)
    End Sub

    <Fact>
    Public Sub GetPictureTags_NotAPicture_GivesNoTag()
        Assert.Empty(ExifTagExtractor.GetPictureTags(New MemoryStream(Text.Encoding.ASCII.GetBytes("plain text"))))
    End Sub

End Class

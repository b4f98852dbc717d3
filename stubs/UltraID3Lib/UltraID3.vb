' Stand-in for UltraID3Lib, the ID3 tag library: reads an MP3's tag and writes it back as ID3v2.3
' through the TagLibSharp package, with only the members that the program calls.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports TagLib
Imports TagLib.Id3v2

Namespace HundredMilesSoftware.UltraID3Lib

    ''' <summary>
    ''' Values are the ID3 text encoding bytes, the same as TagLib's StringType.
    ''' </summary>
    Public Enum TextEncodingTypes
        ID3TextEncodingISO88591 = 0
        UTF16 = 1
    End Enum

    ''' <summary>
    ''' Values are the ID3 picture types, the same as TagLib's PictureType.
    ''' </summary>
    Public Enum PictureTypes
        FrontCover = 3
    End Enum

    Public Class UltraID3
        Private fileName As String
        Public Property ID3v23Tag As ID3v23Tag

        ''' <summary>
        ''' Opens the MP3 and takes the artist, album, title and comments of its tag. Throws when
        ''' the file is missing or not an MP3.
        ''' </summary>
        Public Sub Read(ByVal path As String)
            Using mp3 = TagLib.File.Create(path)
                Dim tag = mp3.Tag
                ID3v23Tag = New ID3v23Tag With {.Artist = tag.FirstPerformer, .Album = tag.Album, .Title = tag.Title, .Comments = tag.Comment}
            End Using
            fileName = path
        End Sub

        ''' <summary>
        ''' Writes the ID3v2.3 tag, when its WriteFlag is set, into the file last read. Pictures
        ''' already in the file stay, and an added picture replaces the one of its type and
        ''' description.
        ''' </summary>
        Public Sub Write()
            If Not ID3v23Tag.WriteFlag Then Return
            Using mp3 = TagLib.File.Create(fileName)
                Dim tag = CType(mp3.GetTag(TagTypes.Id3v2, True), TagLib.Id3v2.Tag)
                tag.Version = 3
                tag.Performers = {ID3v23Tag.Artist}
                tag.Album = ID3v23Tag.Album
                tag.Title = ID3v23Tag.Title
                tag.Comment = ID3v23Tag.Comments
                Dim frames = ID3v23Tag.Frames
                For Each picture In frames.Pictures
                    Dim apic = AttachmentFrame.Get(tag, picture.Description, CType(picture.PictureType, PictureType), True)
                    apic.MimeType = "image/jpeg"
                    apic.Data = New ByteVector(picture.Data)
                    apic.TextEncoding = CType(picture.TextEncoding, StringType)
                Next
                If frames.TextEncoding.HasValue Then
                    Dim encoding = CType(frames.TextEncoding.Value, StringType)
                    For Each textFrame In tag.GetFrames(Of TextInformationFrame)()
                        textFrame.TextEncoding = encoding
                    Next
                    For Each comment In tag.GetFrames(Of CommentsFrame)()
                        comment.TextEncoding = encoding
                    Next
                End If
                mp3.Save()
            End Using
        End Sub
    End Class

    Public Class ID3v23Tag
        Public Property WriteFlag As Boolean
        Public Property Artist As String
        Public Property Album As String
        Public Property Title As String
        Public Property Comments As String
        Public ReadOnly Property Frames As New ID3FrameCollection
    End Class

    ''' <summary>
    ''' Holds the pictures to add and the encoding of the text frames until the tag is written.
    ''' </summary>
    Public Class ID3FrameCollection
        Friend ReadOnly Pictures As New List(Of ID3PictureFrame)
        Friend TextEncoding As TextEncodingTypes?

        Public Sub SetTextEncoding(ByVal encoding As TextEncodingTypes)
            TextEncoding = encoding
        End Sub

        Public Sub Add(ByVal frame As ID3PictureFrame)
            Pictures.Add(frame)
        End Sub
    End Class

    ''' <summary>
    ''' Keeps the picture as JPEG bytes, so the bitmap may be disposed once the tag is written.
    ''' </summary>
    Public Class ID3PictureFrame
        Friend ReadOnly Data As Byte()
        Friend ReadOnly PictureType As PictureTypes
        Friend ReadOnly Description As String
        Friend ReadOnly TextEncoding As TextEncodingTypes

        Public Sub New(ByVal picture As Bitmap, ByVal pictureType As PictureTypes, ByVal description As String, ByVal textEncoding As TextEncodingTypes)
            Using stream As New MemoryStream
                picture.Save(stream, ImageFormat.Jpeg)
                Data = stream.ToArray()
            End Using
            Me.PictureType = pictureType
            Me.Description = description
            Me.TextEncoding = textEncoding
        End Sub
    End Class

End Namespace

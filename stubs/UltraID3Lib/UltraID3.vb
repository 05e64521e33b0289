' Stand-in for the HundredMilesSoftware.UltraID3Lib ID3 tag library, which no registry serves.
' It holds only the members that SpiffCast's MediaCollection calls, and hands the real reading and
' writing of ID3v2.3 and ID3v1 tags and pictures on to TagLibSharp.
Imports System.IO
Imports System.Drawing.Imaging

Namespace HundredMilesSoftware.UltraID3Lib

    Public Enum ID3ExceptionLevels
        Warning
        [Error]
    End Enum

    Public Enum FrameTypes
        Picture
    End Enum

    Public Enum MultipleInstanceFrameTypes
        Picture
    End Enum

    Public Enum PictureTypes
        Other
    End Enum

    Public Enum TextEncodingTypes
        ISO88591
        UTF16
    End Enum

    Public Class ID3MetaDataException
        Inherits Exception
        Public Sub New(ByVal sMessage As String)
            MyBase.New(sMessage)
        End Sub
    End Class

    Public Class GenreInfo
        Public Number As Integer
        Public Name As String

        Public Sub New(ByVal iNumber As Integer, ByVal sName As String)
            Number = iNumber
            Name = sName
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' An attached picture. IsSet tells whether it holds a picture.
    ''' </summary>
    Public Class ID3PictureFrame
        Public Picture As Bitmap

        Public Sub New(ByVal oPicture As Bitmap, ByVal ePictureType As PictureTypes, ByVal sDescription As String, ByVal eEncoding As TextEncodingTypes)
            Picture = oPicture
        End Sub

        Public ReadOnly Property IsSet() As Boolean
            Get
                Return Picture IsNot Nothing
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The tag's frames beside its text fields: the pictures. Cleared tells Write to drop every
    ''' other frame of the file's tag too.
    ''' </summary>
    Public Class ID3FrameCollection
        Inherits CollectionBase
        Friend Cleared As Boolean

        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As Object
            Get
                Return List(iIndex)
            End Get
        End Property

        Public Sub Add(ByVal oFrame As Object)
            List.Add(oFrame)
        End Sub

        Public Overloads Sub Clear()
            List.Clear()
            Cleared = True
        End Sub

        Public Sub Remove(ByVal eFrameType As FrameTypes)
            List.Clear()
        End Sub

        Public Function GetFrames(ByVal eFrameType As MultipleInstanceFrameTypes) As ID3FrameCollection
            Dim colFrames As New ID3FrameCollection
            For Each oFrame As Object In List
                colFrames.Add(oFrame)
            Next
            Return colFrames
        End Function
    End Class

    Public Class ID3v23Tag
        Public Title As String = ""
        Public Artist As String = ""
        Public Album As String = ""
        Public Genre As String = ""
        Public Comments As String = ""
        Public Year As Nullable(Of Short)
        Public TrackNum As Nullable(Of Short)
        Public TrackCount As Nullable(Of Short)
        Public WriteFlag As Boolean = True
        Public Frames As New ID3FrameCollection
    End Class

    Public Class ID3v1Tag
        Public Title As String = ""
        Public Artist As String = ""
        Public Album As String = ""
        Public Comments As String = ""
        Public Year As Nullable(Of Short)
        Public TrackNum As Nullable(Of Short)
        ''' <summary>
        ''' The ID3v1 genre number, an index into GenreInfos; 255 when none is set.
        ''' </summary>
        Public Genre As Byte = 255
        Public WriteFlag As Boolean = True

        Public Sub Clear()
            Title = ""
            Artist = ""
            Album = ""
            Comments = ""
            Year = Nothing
            TrackNum = Nothing
            Genre = 255
        End Sub
    End Class

    Public Class UltraID3
        Private sFilespec As String
        Public ID3v23Tag As New ID3v23Tag
        Public ID3v1Tag As New ID3v1Tag

        ''' <summary>
        ''' ID3v1's genre list as TagLibSharp holds it, numbered from 0.
        ''' </summary>
        Public ReadOnly Property GenreInfos() As ArrayList
            Get
                Dim colGenres As New ArrayList
                Dim aGenres() As String = TagLib.Genres.Audio
                For iC As Integer = 0 To aGenres.Length - 1
                    colGenres.Add(New GenreInfo(iC, aGenres(iC)))
                Next
                Return colGenres
            End Get
        End Property

        Public Shared Function GetCustomEncodedText(ByVal sText As String, ByVal oFrom As System.Text.Encoding, ByVal oTo As System.Text.Encoding) As String
            Return oTo.GetString(oFrom.GetBytes(sText))
        End Function

        Public Function GetExceptions(ByVal eLevel As ID3ExceptionLevels) As ID3MetaDataException()
            Return New ID3MetaDataException() {}
        End Function

        Public Sub Read(ByVal sFilespec As String)
            Me.sFilespec = sFilespec
            ID3v23Tag = New ID3v23Tag
            ID3v1Tag = New ID3v1Tag
            Using oFile As TagLib.File = TagLib.File.Create(sFilespec, "audio/mpeg", TagLib.ReadStyle.None)
                Dim oV2 As TagLib.Id3v2.Tag = CType(oFile.GetTag(TagLib.TagTypes.Id3v2, False), TagLib.Id3v2.Tag)
                If oV2 IsNot Nothing Then
                    With ID3v23Tag
                        .Title = "" & oV2.Title
                        .Artist = "" & oV2.FirstPerformer
                        .Album = "" & oV2.Album
                        .Genre = "" & oV2.FirstGenre
                        .Comments = "" & oV2.Comment
                        .Year = ToNullableShort(oV2.Year)
                        .TrackNum = ToNullableShort(oV2.Track)
                        .TrackCount = ToNullableShort(oV2.TrackCount)
                        For Each oPicture As TagLib.IPicture In oV2.Pictures
                            Try
                                .Frames.Add(New ID3PictureFrame(New Bitmap(New MemoryStream(oPicture.Data.Data)), PictureTypes.Other, "", TextEncodingTypes.UTF16))
                            Catch ex As Exception
                            End Try
                        Next
                    End With
                End If
                Dim oV1 As TagLib.Id3v1.Tag = CType(oFile.GetTag(TagLib.TagTypes.Id3v1, False), TagLib.Id3v1.Tag)
                If oV1 IsNot Nothing Then
                    With ID3v1Tag
                        .Title = "" & oV1.Title
                        .Artist = "" & oV1.FirstPerformer
                        .Album = "" & oV1.Album
                        .Comments = "" & oV1.Comment
                        .Year = ToNullableShort(oV1.Year)
                        .TrackNum = ToNullableShort(oV1.Track)
                        .Genre = TagLib.Genres.AudioToIndex("" & oV1.FirstGenre)
                    End With
                End If
            End Using
        End Sub

        Public Sub Write()
            Using oFile As TagLib.File = TagLib.File.Create(sFilespec, "audio/mpeg", TagLib.ReadStyle.None)
                If Not ID3v1Tag.WriteFlag Then oFile.RemoveTags(TagLib.TagTypes.Id3v1)
                If ID3v23Tag.WriteFlag Then
                    If ID3v23Tag.Frames.Cleared Then oFile.RemoveTags(TagLib.TagTypes.Id3v2)
                    Dim oV2 As TagLib.Id3v2.Tag = CType(oFile.GetTag(TagLib.TagTypes.Id3v2, True), TagLib.Id3v2.Tag)
                    oV2.Version = 3
                    With ID3v23Tag
                        oV2.Title = .Title
                        oV2.Performers = New String() {.Artist}
                        oV2.Album = .Album
                        oV2.Genres = New String() {.Genre}
                        oV2.Comment = .Comments
                        oV2.Year = If(.Year.HasValue, CUInt(.Year.Value), 0UI)
                        oV2.Track = If(.TrackNum.HasValue, CUInt(.TrackNum.Value), 0UI)
                        oV2.TrackCount = If(.TrackCount.HasValue, CUInt(.TrackCount.Value), 0UI)
                        Dim colPictures As New ArrayList
                        For Each oFrame As ID3PictureFrame In .Frames
                            If oFrame.IsSet Then
                                Dim oStream As New MemoryStream
                                oFrame.Picture.Save(oStream, ImageFormat.Jpeg)
                                Dim oPicture As New TagLib.Picture(New TagLib.ByteVector(oStream.ToArray()))
                                oPicture.Type = TagLib.PictureType.Other
                                oPicture.MimeType = "image/jpeg"
                                oPicture.Description = ""
                                colPictures.Add(oPicture)
                            End If
                        Next
                        oV2.Pictures = CType(colPictures.ToArray(GetType(TagLib.IPicture)), TagLib.IPicture())
                    End With
                End If
                oFile.Save()
            End Using
        End Sub

        Private Shared Function ToNullableShort(ByVal lValue As UInteger) As Nullable(Of Short)
            If lValue = 0 Then Return Nothing
            Return CShort(lValue)
        End Function
    End Class
End Namespace

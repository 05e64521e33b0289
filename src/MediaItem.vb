''' <summary>
''' One song, video or photo of the collection, keyed by the hash of its full path. Serializable,
''' since MediaWatcher and PersistCollection keep the collection in mediacollection.bin.
''' </summary>
<Serializable()> _
Public Class MediaItem
    Public Key As String = ""
    Public Type As String = ""
    Public Filespec As String = ""
    Public Filename As String = ""
    Public Extension As String = ""
    Public Title As String = ""
    Public Artist As String = ""
    Public Album As String = ""
    Public Genre As String = ""
    Public Year As String = ""
    Public TrackNum As String = ""
    Public TrackCount As String = ""
    Public Comments As String = ""
    Public Director As String = ""
    Public Duration As String = ""
    Public Bitrate As String = ""
    Public Dimensions As String = ""
    Public SizeBytes As String = ""
    Public VideoCodec As String = ""
    Public AudioCodec As String = ""
    Public HasImage As Boolean = False
    Public HasThumbImage As Boolean = False
    Public ItemAvailable As Boolean = True
    Public LastUpdate As DateTime = Now()
    Public PendingAlbumArtSource As String = ""
    Public PendingAlbumArtRawID As String = ""

    Public Sub New(ByVal sKey As String, ByVal sType As String, ByVal sFilespec As String, ByVal sFilename As String, ByVal sExtension As String)
        Key = sKey
        Type = sType
        Filespec = sFilespec
        Filename = sFilename
        Extension = sExtension
    End Sub

    ''' <summary>
    ''' Read from Dimensions ("640x480"); 0 while the dimensions are unknown.
    ''' </summary>
    Public ReadOnly Property DimensionWidth() As Long
        Get
            Return Val(Split(Dimensions & "x", "x")(0))
        End Get
    End Property

    Public ReadOnly Property DimensionHeight() As Long
        Get
            Return Val(Split(Dimensions & "x", "x")(1))
        End Get
    End Property
End Class

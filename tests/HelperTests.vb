Imports System.Threading
Imports System.Windows.Forms
Imports SpiffCast

''' <summary>
''' The list dialog, the machine snapshot and the helpers that the jobs rest on.
''' </summary>
<Collection("Program")> _
Public Class HelperTests

    ''' <summary>
    ''' Shows frmListSelect for real and, once it is up, lets sAct pick and close it.
    ''' </summary>
    Private Shared Function RunListSelect(ByVal sDefault As String, ByVal sAct As Action(Of frmListSelect)) As String
        Dim sResult As String = Nothing
        Dim thrdDialog As New Thread(Sub()
                                         Dim oForm As New frmListSelect
                                         AddHandler oForm.Shown, Sub() sAct(oForm)
                                         Dim colList As New Collection
                                         colList.Add("Rock") : colList.Add("Jazz") : colList.Add("Funk")
                                         sResult = oForm.GetSelection("Genre", "Pick a genre", colList, sDefault)
                                     End Sub)
        thrdDialog.SetApartmentState(ApartmentState.STA)
        thrdDialog.Start()
        Assert.True(thrdDialog.Join(20000))
        Return sResult
    End Function

    <Fact()> _
    Public Sub ListSelectReturnsThePickedRowOrTheDefaultOnCancel()
        Assert.Equal("Jazz", RunListSelect("Jazz", Sub(f) f.OK_Button.PerformClick()))
        Assert.Equal("Funk", RunListSelect("Jazz", Sub(f)
                                                         f.ListBox1.SelectedIndex = 2
                                                         f.OK_Button.PerformClick()
                                                     End Sub))
        Assert.Equal("Jazz", RunListSelect("Jazz", Sub(f)
                                                         f.ListBox1.SelectedIndex = 0
                                                         f.Cancel_Button.PerformClick()
                                                     End Sub))
        Assert.Equal("", RunListSelect("Blues", Sub(f) f.OK_Button.PerformClick()))
        Assert.Equal("Rock", RunListSelect("Blues", Sub(f)
                                                          f.ListBox1.SelectedIndex = 0
                                                          f.OK_Button.PerformClick()
                                                      End Sub))
    End Sub

    <Fact()> _
    Public Sub MachineInformationEndsQuicklyWithoutThrowing()
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Dim oInfo As New MachineInformation
        Assert.True(oWatch.Elapsed.TotalSeconds < 15)
        Assert.NotNull(oInfo.CPU.Processors)
    End Sub

    <Fact()> _
    Public Sub RegexMatchIsFalseForABadPattern()
        Assert.True(RegexMatch("cover.jpg", "\.jpg$"))
        Assert.False(RegexMatch("cover.jpg", "(unclosed"))
    End Sub

    <Fact()> _
    Public Sub OptionListsRoundTripWithQuotesTurnedAndControlCharactersBlanked()
        Dim sXML As String = optionArrayToXML(New ArrayList From {"Title", "Year"}, New ArrayList From {"Say ""Hi""", "19" & vbTab & "69" & vbCr})
        Assert.Equal("<option value='Say 'Hi''>Title</option><option value='19 69'>Year</option>", sXML)
        Dim colTexts As New ArrayList, colValues As New ArrayList
        optionXMLToArray("<option value='Come Together'>Title</option><option value=''>Comments</option>", colTexts, colValues)
        Assert.Equal(New Object() {"Title", "Comments"}, colTexts.ToArray())
        Assert.Equal(New Object() {"Come Together", ""}, colValues.ToArray())
    End Sub

    <Fact()> _
    Public Sub EncodeXMLEscapesEveryMarkupCharacter()
        Assert.Equal("&lt;a href=&quot;x&quot;&gt;Tom &amp; Jerry&apos;s&lt;/a&gt;", EncodeXML("<a href=""x"">Tom & Jerry's</a>"))
        Assert.Equal("Jerry's &amp; &quot;Tom&quot;", EncodeXMLForXspfPlayer("Jerry's & ""Tom"""))
    End Sub

    <Fact()> _
    Public Sub ByteAndBitrateTextsChangeUnitAtTheBandEdges()
        Assert.Equal("0 Bytes", ConvertBytesToString(0))
        Assert.Equal("1023 Bytes", ConvertBytesToString(1023))
        Assert.Equal(Format(1, "#0.00") & " KB", ConvertBytesToString(1024))
        Assert.Equal(Format(1, "#0.00") & " MB", ConvertBytesToString(1048576))
        Assert.Equal(Format(1, "#0.00") & " GB", ConvertBytesToString(1073741824))
        Assert.Equal("", ConvertBitrateToString(0))
        Assert.Equal("1023 bit/s", ConvertBitrateToString(1023))
        Assert.Equal(Format(1, "#0.00") & " kbit/s", ConvertBitrateToString(1024))
        Assert.Equal(Format(1, "#0.00") & " Mbit/s", ConvertBitrateToString(1048576))
    End Sub

    <Fact()> _
    Public Sub SafeFileNamesReplaceEveryReservedCharacter()
        Assert.Equal("a_b_c_d_e_f_g_h_i_j", GetSafeFileName("a<b>c""d?e*f\g/h|i:j"))
    End Sub

    <Fact()> _
    Public Sub FindDirectoryByNameStopsAtTheFirstUnlessAskedForAll()
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "spiffcast-find-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(sRoot, "a", "VLC-one"))
        Directory.CreateDirectory(Path.Combine(sRoot, "b", "vlc-two"))
        Dim colOne As New ArrayList, colAll As New ArrayList
        FindDirectoryByName(sRoot, "VLC", False, True, colOne)
        FindDirectoryByName(sRoot, "VLC", True, True, colAll)
        Assert.Equal(1, colOne.Count)
        Assert.Equal(2, colAll.Count)
        Directory.Delete(sRoot, True)
    End Sub

    <Fact()> _
    Public Sub CreateHashIsStableAndTellsTextsApart()
        Assert.Equal(CreateHash("/music/a.mp3"), CreateHash("/music/a.mp3"))
        Assert.NotEqual(CreateHash("/music/a.mp3"), CreateHash("/music/b.mp3"))
        Assert.Matches("^[0-9A-F]{16,32}$", CreateHash("/music/a.mp3"))
    End Sub
End Class

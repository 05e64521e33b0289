''' <summary>
''' Turns one RGB hex color into a scheme of up to four related colors, each with four shade
''' variants rendered as "#RRGGBB" strings. The input's RGB hue is mapped onto a 24-entry wheel
''' keyed every 15 degrees, and col(0) is set to that wheel angle. createScheme then rotates the
''' other entries away from col(0) by scheme and spread, and generateColors renders them. The nested
''' aColor objects read colWheel and varPresets back through oParent, so both tables must be filled
''' before any aColor is built. usedColors decides how many entries generateColors refreshes.
''' </summary>
Public Class RYBColor

    ''' <summary>
    ''' Number of col entries that generateColors renders; createScheme sets it from 1 (mono) up to
    ''' 4 (tetrad, or analog with complement).
    ''' </summary>
    Private usedColors As Integer = 1
    Dim schemeNames() As String = {"mono", "compl", "triad", "tetrad", "analog"}
    ''' <summary>
    ''' Stays "mono" unless the constructor finds a case-insensitive match in schemeNames;
    ''' createScheme compares it against the lowercase names.
    ''' </summary>
    Dim usedScheme = "mono"

    ''' <summary>
    ''' Four slots: index 0 holds the main hue and 1 to 3 are placed relative to it by createScheme.
    ''' </summary>
    Public col(3) As aColor

    Private bussy As Boolean = False
    ''' <summary>
    ''' When set, getHex rounds each channel to a multiple of 51.
    ''' </summary>
    Private webSnap As Boolean = False
    Private usedPreset As String = "default"
    ''' <summary>
    ''' Scales the scheme angle in createScheme; setSpread keeps it within 0 to 1, while the
    ''' constructor stores it unclamped.
    ''' </summary>
    Private spreadFactor As Double = 0.0
    Private bUseComplement As Boolean
    ''' <summary>
    ''' Keyed by the wheel angle as text, "0" to "345" in steps of 15; each array holds R, G, B on 0
    ''' to 255, the angle again, then two percentages that MoveHue reads as baseS and baseV.
    ''' </summary>
    Friend colWheel As New Collection
    ''' <summary>
    ''' Each array holds four S,V pairs, one per variant; a negative value means that fraction of
    ''' the base saturation or value, e.g. -0.7 for V gives 70 percent of baseV.
    ''' </summary>
    Public varPresets As New Collection

    Public Sub New(ByVal sMainColorRGBHex As String, ByVal schemeName As String, ByVal sPreset As String, ByVal bUseComplement As Boolean, ByVal dSpread As Double, ByVal bWebColors As Boolean)

        ' The wheel has to be complete before the aColor objects are created, because each one
        ' calls MoveHue, which looks up two wheel keys.
        colWheel.Add(New Double() {&HFF, &H0, &H0, &H0, 100, 100}, "0")
        colWheel.Add(New Double() {255, 51, 0, 15, 100, 100}, "15")
        colWheel.Add(New Double() {255, 102, 0, 30, 100, 100}, "30")
        colWheel.Add(New Double() {255, 128, 0, 45, 100, 100}, "45")
        colWheel.Add(New Double() {255, 153, 0, 60, 100, 100}, "60")
        colWheel.Add(New Double() {255, 178, 0, 75, 100, 100}, "75")
        colWheel.Add(New Double() {255, 204, 0, 90, 100, 100}, "90")
        colWheel.Add(New Double() {255, 229, 0, 105, 100, 100}, "105")
        colWheel.Add(New Double() {255, 255, 0, 120, 100, 100}, "120")
        colWheel.Add(New Double() {204, 255, 0, 135, 100, 100}, "135")
        colWheel.Add(New Double() {153, 255, 0, 150, 100, 100}, "150")
        colWheel.Add(New Double() {51, 255, 0, 165, 100, 100}, "165")
        colWheel.Add(New Double() {0, 204, 0, 180, 100, 80}, "180")
        colWheel.Add(New Double() {0, 178, 102, 195, 100, 70}, "195")
        colWheel.Add(New Double() {0, 153, 153, 210, 100, 60}, "210")
        colWheel.Add(New Double() {0, 102, 178, 225, 100, 70}, "225")
        colWheel.Add(New Double() {0, 51, 204, 240, 100, 80}, "240")
        colWheel.Add(New Double() {25, 25, 178, 255, 100, 70}, "255")
        colWheel.Add(New Double() {51, 0, 153, 270, 100, 60}, "270")
        colWheel.Add(New Double() {64, 0, 153, 285, 100, 60}, "285")
        colWheel.Add(New Double() {102, 0, 153, 300, 100, 60}, "300")
        colWheel.Add(New Double() {153, 0, 153, 315, 100, 60}, "315")
        colWheel.Add(New Double() {204, 0, 153, 330, 100, 80}, "330")
        colWheel.Add(New Double() {229, 0, 102, 345, 100, 90}, "345")

        varPresets.Add(New Double() {-1, -1, 1, -0.7, 0.25, 1, 0.5, 1}, "default")
        varPresets.Add(New Double() {0.5, -0.9, 0.5, 0.5, 0.1, 0.9, 0.75, 0.75}, "pastel")
        varPresets.Add(New Double() {0.3, -0.8, 0.3, 0.5, 0.1, 0.9, 0.5, 0.75}, "soft")
        varPresets.Add(New Double() {1.0, -1.0, 1.0, -0.6, 0.1, 1.0, 0.6, 1.0}, "hard")
        varPresets.Add(New Double() {0.25, 1.0, 0.5, 0.75, 0.1, 1.0, 0.5, 1.0}, "light")
        varPresets.Add(New Double() {0.1, -0.85, 0.1, 0.5, 0.1, 1.0, 0.1, 0.75}, "pale")
        ' Placeholder key so SearchRGB can always Remove "work" before adding the entry built from
        ' the input color.
        varPresets.Add(New Double, "work")


        'reset treestructure for each colorvariant
        Dim i As Integer
        For i = 0 To 3
            ' Every color starts at wheel angle 60; the real hue comes from SearchRGB below.
            col(i) = New aColor(60, Me)
        Next

        'identify scheme
        For Each curScheme In schemeNames
            ' An unmatched name leaves usedScheme at "mono".
            If schemeName.ToLower = curScheme.ToLower Then
                usedScheme = curScheme
            End If
        Next

        'set preset
        usedPreset = sPreset
        ' SearchRGB ends by switching every color to the "work" preset, so the variants set here
        ' are replaced before the constructor returns.
        switchPreset(sPreset)

        ' This already runs createScheme through setMainColor, before spreadFactor and webSnap are
        ' assigned, so that first scheme uses the field defaults.
        SearchRGB(sMainColorRGBHex)
        ' The complement is only ever shown for the analog scheme.
        Me.bUseComplement = bUseComplement And usedScheme = "analog"

        'setspread - the difference between tringle,tetarda and x-color scheme
        spreadFactor = dSpread


        webSnap = bWebColors

        ' Rebuilds the scheme now that spread and web snapping are known; False keeps the "work"
        ' variants set by SearchRGB.
        createScheme(False) '(setDefaults set to false to preserve previous set variants)
    End Sub

    Public Function dec2hex(ByVal n As Integer) As String
        Dim h As String = Hex(n)
        ' Pads single digits, e.g. 10 gives "A" and then "0A"; values over 255 would yield more
        ' than two digits.
        If h.Length < 2 Then h = "0" & h
        Return h.ToUpper
    End Function

    Private Function hex2dec(ByVal n As String) As Byte
        ' Byte.Parse throws for text that is not hex or exceeds FF, so a malformed input color
        ' fails in SearchRGB.
        Return Byte.Parse(n, Globalization.NumberStyles.HexNumber)
    End Function

    Private Function col2Gray(ByVal r As Byte, ByVal g As Byte, ByVal b As Byte) As String

        ' Luma weights 0.299, 0.587 and 0.114; white 255,255,255 gives 255 and so "FFFFFF".
        Dim grayvalue = Math.Round(((r * 0.299) + (g * 0.587) + (b * 0.114)))

        Return dec2hex(grayvalue) & dec2hex(grayvalue) & dec2hex(grayvalue)
    End Function

    'change Color
    Private Sub setMainColor(ByVal H As Double, ByVal moveonly As Boolean)

        'set basecolor (=first color) to new hue value
        col(0).setBaseColor(H)

        ' moveonly True keeps the current variants; False resets every color to the "default"
        ' preset.
        createScheme(Not moveonly)

    End Sub

    'change preset
    Private Sub switchPreset(ByVal preset As String)
        usedPreset = preset
        'set deafault variants
        Dim i As Integer
        For i = 0 To 3
            ' Every color gets the same preset; setVariantPreset falls back to "default" for an
            ' unknown name.
            col(i).setVariantPreset(preset)
        Next


        generateColors()
    End Sub

    Private Sub setVar(ByVal colNr As Integer, ByVal varNr As Integer, ByVal S As Double, ByVal V As Double)

        'set new variant values
        If col(colNr).S(varNr) <> S Or col(colNr).V(varNr) <> V Then
            ' Writes only when the pair changed, but colors are regenerated either way; colNr and
            ' varNr must be 0 to 3.
            col(colNr).setVariant(varNr, S, V)
        End If

        generateColors()
    End Sub

    'set spread factor if necessary
    Public Sub setSpread(ByVal dSpread As Double)
        ' Out-of-range values are clamped, e.g. 1.4 becomes 1.
        If dSpread < 0 Then dSpread = 0
        If dSpread > 1 Then dSpread = 1
        spreadFactor = dSpread
        createScheme(False)
    End Sub

    'create colorstrings
    Private Sub generateColors()
        Dim nr As Integer, var As Integer
        For nr = 0 To 3
            ' Entries at or beyond usedColors keep the strings they held before, e.g. col(3) after
            ' a change from tetrad to mono.
            If nr < usedColors Then
                For var = 0 To 3
                    col(nr).sColorHex(var) = "#" & col(nr).getHex(webSnap, var)
                Next
            End If
        Next
    End Sub

    'rotate col according to scheme
    Private Sub createScheme(ByVal setDefaults As Boolean)
        Dim i As Integer, H As Double, angle As Double

        ' Every rotation starts from col(0).H, and each target is first reset to that hue because
        ' rotate adds to its own current hue; otherwise the angles would pile up over repeated
        ' calls.
        H = col(0).H

        If usedScheme = "mono" Then
            usedColors = 1

        ElseIf usedScheme = "compl" Then
            usedColors = 2
            col(1).setBaseColor(H)
            col(1).rotate(180)

        ElseIf usedScheme = "triad" Then
            usedColors = 3
            ' Example: spread 0.5 gives angle 30, so col(1) sits at H+150 and col(2) at H+210.
            angle = 60 * spreadFactor  'variable Winkeländerung  0 bis 60°   -> ergibt 60 bis 180°
            col(1).setBaseColor(H)
            col(1).rotate(180 - angle)
            col(2).setBaseColor(H)
            col(2).rotate(180 + angle)

        ElseIf usedScheme = "tetrad" Then
            usedColors = 4
            ' Spread 0 collapses the four colors onto two hues, col(3) on col(0) and col(2) on
            ' col(1); spread 1 gives 90-degree steps.
            angle = 90 * spreadFactor  'variable Winkeländerung  0 bis 90°   -> ergibt 90 bis 180°
            col(1).setBaseColor(H)
            col(1).rotate(180)
            col(2).setBaseColor(H)
            col(2).rotate(180 + angle)
            col(3).setBaseColor(H)
            col(3).rotate(angle)

        ElseIf usedScheme = "analog" Then
            usedColors = 3
            ' col(1) and col(2) sit at H+angle and H-angle; col(3) is always computed as the
            ' complement but is rendered only when bUseComplement raises usedColors to 4.
            angle = 60 * spreadFactor  'variable Winkeländerung  0 bis 60°   -> ergibt 60 bis 120°
            col(1).setBaseColor(H)
            col(1).rotate(angle)
            col(2).setBaseColor(H)
            col(2).rotate(360 - angle)
            col(3).setBaseColor(H)
            col(3).rotate(180)

            If bUseComplement Then usedColors = 4
        End If

        'reset variants to default if requestet
        If setDefaults Then
            ' Only when setDefaults is True; the constructor and setSpread pass False, so their
            ' variants survive.
            For i = 0 To 3
                col(i).setVariantPreset("default")
            Next
        End If

        generateColors()
    End Sub

    Private Function RGB2HSV(ByVal r As Double, ByVal g As Double, ByVal b As Double) As Double()
        'in HSV ist:
        '   h =        Hue (im 360°-Kreis)
        '   s =        Saturation   (farbigkeitsgrad 0...1)
        '   v =        Value   (Helligkeitsgrad 0...1)

        'Umrechnung nach http://en.wikipedia.org/wiki/HSV_color_space#Conversion_from_RGB_to_HSV

        Dim h, s, v, min_v, max_v, delta_v As Double

        Dim res(2) As Double

        'betragsmäßig größten und kleinsten wert finden
        min_v = Math.Min(r, Math.Min(g, b))
        max_v = Math.Max(r, Math.Max(g, b))

        delta_v = max_v - min_v

        v = max_v

        ' Covers every gray, not only black: with r=g=b delta_v is 0, so hue and saturation are 0
        ' and v is the shared level.
        If delta_v > 0 Then
            s = delta_v / max_v
        Else
            'r = g = b = 0        // s = 0, v is undefined
            s = 0
            h = 0
            res(0) = h
            res(1) = s
            res(2) = v
            Return res
        End If

        'ansonsten ist S>0 und damit der Farbwert eindeutig
        If r = max_v Then
            ' Offset in units of 60 degrees; orange 1, 128/255, 0 gives about 0.502, which becomes
            ' about 30.1 degrees below.
            h = (g - b) / delta_v        ' between yellow & magenta
        ElseIf (g = max_v) Then
            h = 2 + (b - r) / delta_v    ' between cyan & yellow
        Else
            h = 4 + (r - g) / delta_v    ' between magenta & cyan
        End If

        h *= 60                          ' degrees
        ' Only the red branch can go negative, e.g. -26.7 becomes 333.3.
        If (h < 0) Then h += 360

        res(0) = h
        res(1) = s
        res(2) = v

        Return res
    End Function

    Private Sub SearchRGB(ByVal sMainColorRGBHex As String)

        'aus RGB-Wert Winkel bestimmen


        Dim sOrgColor = sMainColorRGBHex

        'Farbe in RGB zerlegen und (+ in HSV umrechnen)
        While sOrgColor.StartsWith("#") : sOrgColor = sOrgColor.Substring(1) : End While
        ' Short strings are zero-padded on the left, so "#F00" becomes "000F00"; only the first
        ' six characters are read.
        While sOrgColor.Length < 6 : sOrgColor = "0" & sOrgColor : End While
        Dim r, g, b As Double
        r = hex2dec(sOrgColor.Substring(0, 2))
        g = hex2dec(sOrgColor.Substring(2, 2))
        b = hex2dec(sOrgColor.Substring(4, 2))

        ' RGB2HSV expects channels scaled to 0 to 1.
        Dim HSV = RGB2HSV(r / 255, g / 255, b / 255)
        Dim H = HSV(0)

        Dim wheelEntry As Double(), hsvRes As Double(), wheelHue As Double
        Dim lo As Double = 0, loKey As Integer = 0, hi As Double = 1000
        Dim hiKey As Integer, finalHue As Double, partVal As Double, mainS As Double, mainV As Double

        ' Finds the scanned wheel entries whose own RGB hue brackets H from below (lo, key loKey) and
        ' above (hi, key hiKey), then maps H linearly between their keys. Yellow FFFF00 has RGB hue
        ' 60, which matches entry "120" exactly, so it lands at 120 on this wheel.
        For i As Integer = 0 To 345 Step 15
            'Farbe mit selbem HSV-Wert(Hue) finden
            wheelEntry = colWheel(CStr(i))
            ' Each wheel entry's RGB hue is measured with the same conversion, so the bracket
            ' compares like values.
            hsvRes = RGB2HSV(wheelEntry(0) / 255, wheelEntry(1) / 255, wheelEntry(2) / 255)
            wheelHue = hsvRes(0)

            If (wheelHue >= lo And wheelHue <= H) Then
                lo = wheelHue
                loKey = i
            End If

            If (wheelHue <= hi And wheelHue >= H) Then
                hi = wheelHue
                hiKey = i
            End If
        Next

        'Spezialfall:  letzter Winkel (als 360° ansehen)
        If hi = 0 Or hi > 360 Then
            hi = 360
            hiKey = 360
        End If

        'subCalculation
        If hi <> lo Then
            ' An exact match makes hi equal lo, so the lower key is used unchanged; for H 350 the
            ' fraction is (350-333.3)/(360-333.3), about 0.63.
            partVal = (H - lo) / (hi - lo)
        Else
            partVal = 0
        End If

        ' Continuing, 345 + 0.63*15 rounds to 354; an RGB hue of 27, between entry "30" (hue 24)
        ' and "45" (about 30.1), gives 30 + 0.49*15, rounded to 37.
        finalHue = Math.Round(loKey + (partVal * (hiKey - loKey)))

        ' A result of exactly 360 is kept here, and MoveHue's Mod turns it into 0.
        If finalHue > 360 Then finalHue -= 360
        If finalHue < 0 Then finalHue += 360

        mainS = HSV(1)
        mainV = HSV(2)

        varPresets.Remove("work")
        ' Variant 0 reproduces the input's own saturation and value, variant 1 drops value to 70
        ' percent, and variants 2 and 3 keep full value at a quarter and half of that saturation;
        ' none is negative, so getS and getV use them as absolute values.
        varPresets.Add(New Double() {mainS, mainV, mainS, mainV * 0.7, mainS * 0.25, 1, mainS * 0.5, 1}, "work")

        'ColorHue übertragen - Variante false -> kein Defaultreset
        setMainColor(finalHue, True)

        'Alle Farben auf work (=default) setzen
        switchPreset("work")

    End Sub

    '***************************************************************************************[ aColor - Class ]***********************************************************************************************************

    Public Class aColor


        'BaseColor
        Public S(3), V(3), H As Double
        ''' <summary>
        ''' Base RGB on 0 to 255 and S, V as fractions 0 to 1, all interpolated by MoveHue between
        ''' the two wheel entries around H.
        ''' </summary>
        Public baseR, baseG, baseB, baseS, baseV As Double
        Public oParent As RYBColor

        ''' <summary>
        ''' Filled by generateColors with "#" plus six hex digits per variant.
        ''' </summary>
        Public sColorHex(3) As String
        'Variant (S,V)


        Sub New(ByVal H As Double, ByVal oParent As RYBColor)
            ' oParent must be set before setBaseColor, since MoveHue reads oParent.colWheel.
            Me.oParent = oParent
            'Set Basecolor
            setBaseColor(H)
        End Sub


        Public Sub setBaseColor(ByVal H As Double)
            MoveHue(H)
        End Sub

        Public Function avrg(ByVal a As Double, ByVal b As Double, ByVal k As Double) As Double
            ' The step is rounded, so integer endpoints give integers, e.g. 102 to 128 at k 0.467
            ' gives 102 + 12 = 114.
            Return a + Math.Round((b - a) * k)
        End Function

        Public Sub MoveHue(ByVal H As Double)
            Me.H = H

            ' h1 is the multiple of 15 at or below the rounded hue and h2 the next key, wrapping
            ' 345 to 0; H is expected to be non-negative so both keys exist. H 37 gives hx 7, k
            ' about 0.467, h1 30 and h2 45, while 44.6 rounds to 45 with hx 0.6, so h1 is 45 and k
            ' is 0.04.
            Dim h0 As Double = Math.Round(Me.H) Mod 360.0
            Dim hx As Double = (h0 Mod 15.0) + (Me.H - Math.Floor(Me.H))
            Dim k = hx / 15.0
            Dim h1 = h0 - Math.Floor(hx)
            Dim h2 = (h1 + 15.0) Mod 360.0

            Dim l1 As Double() = oParent.colWheel(CStr(h1))
            Dim l2 As Double() = oParent.colWheel(CStr(h2))


            baseR = avrg(l1(0), l2(0), k)
            baseG = avrg(l1(1), l2(1), k)
            baseB = avrg(l1(2), l2(2), k)
            baseS = avrg(l1(4), l2(4), k) / 100.0
            baseV = avrg(l1(5), l2(5), k) / 100.0
        End Sub

        Public Sub setVariant(ByVal varNr As Integer, ByVal S As Double, ByVal V As Double)
            Me.S(varNr) = S
            Me.V(varNr) = V
        End Sub

        Public Function getS(ByVal varNr As Integer) As Double
            Dim sat As Double = Me.S(varNr)

            If sat < 0.0 Then
                ' A negative stored value multiplies baseS, e.g. -1 returns baseS itself; the
                ' result is clamped to 0 to 1.
                sat = -Me.S(varNr) * Me.baseS
            Else
                sat = Me.S(varNr)
            End If

            If sat > 1.0 Then sat = 1.0
            If sat < 0.0 Then sat = 0.0
            Return sat
        End Function

        Public Function getV(ByVal varNr As Integer) As Double
            Dim val As Double = Me.V(varNr)

            If val < 0.0 Then
                ' Same rule for value: -0.7 with baseV 0.8 gives 0.56.
                val = -Me.V(varNr) * Me.baseV
            Else
                val = Me.V(varNr)
            End If

            If val > 1.0 Then val = 1.0
            If val < 0.0 Then val = 0.0
            Return val
        End Function

        Public Sub setVariantPreset(ByVal sPreset As String)
            Dim values() As Double, i As Integer

            ' Unknown preset names fall back to "default".
            If Not oParent.varPresets.Contains(sPreset) Then
                values = oParent.varPresets("default")
            Else
                values = oParent.varPresets(sPreset)
            End If

            For i = 0 To 3
                ' Pairs are read in order, so indexes 0 and 1 feed variant 0, and 6 and 7 feed
                ' variant 3.
                setVariant(i, values(2 * i), values(2 * i + 1))
            Next

        End Sub

        Public Function getHex(ByVal bWebColors As Boolean, ByVal varNR As Integer) As String

            'berechne rgb werte
            Dim r, g, b, sat, val, minRGB, maxRGB, delta_v, delta_s As Double

            maxRGB = Math.Max(Math.Max(baseR, baseG), baseB)
            minRGB = Math.Min(Math.Min(baseR, baseG), baseB)

            ' A negative variant number renders the base color itself.
            If varNR < 0 Then val = baseV Else val = getV(varNR)
            If varNR < 0 Then sat = baseS Else sat = getS(varNR)

            delta_v = val * 255.0


            If maxRGB > 0.0 Then
                ' delta_s scales the base so its largest channel reaches val*255: at sat 1 each
                ' channel is base*val*255/maxRGB, and at sat 0 every channel is val*255, a gray.
                delta_s = delta_v / maxRGB
            Else
                delta_s = 0
            End If

            ' Example: base 255,114,0 with val 0.7 and sat 1 gives delta_v 178.5 and delta_s 0.7,
            ' so r rounds to 178 (half to even), g to 80 and b to 0.
            r = Math.Round(delta_v - ((delta_v - baseR * delta_s) * sat))
            If r > 255 Then r = 255


            g = Math.Round(delta_v - ((delta_v - baseG * delta_s) * sat))
            If g > 255 Then g = 255

            b = Math.Round(delta_v - ((delta_v - baseB * delta_s) * sat))
            If b > 255 Then b = 255

            'Hex erzeugen - wenn WebColor, dann in 51er Schritten berechnen
            If bWebColors Then

                ' Snaps to the nearest of 0, 51, ..., 255, e.g. 80 becomes 102.
                r = Math.Round(r / 51) * 51
                g = Math.Round(g / 51) * 51
                b = Math.Round(b / 51) * 51

            End If

            Return oParent.dec2hex(CInt(r)) & oParent.dec2hex(CInt(g)) & oParent.dec2hex(CInt(b))
        End Function

        Public Sub rotate(ByVal angle As Double)
            ' Wraps past 360, e.g. H 300 rotated by 180 gives 120.
            Dim newVal As Double = (Me.H + angle) Mod 360
            setBaseColor(newVal)
        End Sub

    End Class

End Class

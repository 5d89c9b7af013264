''' <summary>
''' Builds old panels in a temporary folder and checks what ReadFromFile and Upgrade make of them.
''' </summary>
Public Class CPanelCfgTests
	Implements IDisposable

	''' <summary>
	''' A fresh random folder per instance, so tests never see each other's panels or textures.
	''' </summary>
	Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

	Public Sub New()
		' Every panel, bitmap and output file a test writes goes under this folder, including the
		' d3d or chosen subfolder.
		Directory.CreateDirectory(dir)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Deleting recursively also removes the texture subfolder that Upgrade creates.
		Directory.Delete(dir, True)
	End Sub

	''' <summary>
	''' Writes a solid-colour bitmap of the given size, so each expected pixel or texture size can
	''' be traced back to its source image.
	''' </summary>
	Private Sub Bmp(ByVal name As String, ByVal w As Integer, ByVal h As Integer, ByVal col As Color)
		Using bm As New Bitmap(w, h), g As Graphics = Graphics.FromImage(bm)
			g.Clear(col)
			bm.Save(Path.Combine(dir, name), ImageFormat.Bmp)
		End Using
	End Sub

	Private Function TextureSize(ByVal name As String) As Size
		' The image is disposed before returning, because Image.FromFile keeps the file locked
		' until then and the folder is deleted in Dispose.
		Using img As Image = Image.FromFile(Path.Combine(dir, name))
			Return img.Size
		End Using
	End Function

	''' <summary>
	''' Writes panel.cfg, reads it and upgrades it to panel2.cfg as a caller does, and returns the
	''' new file's text with "\n" line ends.
	''' </summary>
	Private Function Upgrade(ByVal oldPanel As String, Optional ByVal setUp As Action(Of CPanelCfg) = Nothing) As String
		File.WriteAllText(Path.Combine(dir, "panel.cfg"), oldPanel)
		Using cfg As New CPanelCfg
			' Needle images are read from the same folder as the panel, so prs_low.bmp and
			' prs_up.bmp must be made there by the test.
			cfg.NeedleDirectory = dir
			' Options such as SubFolder or PowerNotchCount are set before reading, in the same
			' order a caller would use.
			If setUp IsNot Nothing Then setUp(cfg)
			cfg.ReadFromFile(Path.Combine(dir, "panel.cfg"))
			cfg.Upgrade(Path.Combine(dir, "panel2.cfg"))
		End Using
		' ReadAllLines drops the line ends, so the comparison holds whether the writer uses CRLF
		' or LF.
		Return String.Join(vbLf, File.ReadAllLines(Path.Combine(dir, "panel2.cfg")))
	End Function

	<Fact>
	Public Sub UpgradeWritesPanelFileAndTextures()
		Bmp("base.bmp", 480, 300, Color.Gray)
		Bmp("cover.bmp", 40, 30, Color.White)
		' 13 frames of 16 x 16: 5 power notches leave 8 brake frames.
		Bmp("brake.bmp", 16 * 13, 16, Color.Red)
		Bmp("digits.bmp", 10, 120, Color.Green)
		Bmp("prs_low.bmp", 64, 200, Color.Black)
		Bmp("prs_up.bmp", 64, 200, Color.Black)

		Dim text As String = Upgrade("[Panel]
Background = base.bmp
[PressureGauge]
Cover = cover.bmp
Center = 100, 200
Radius = 30
Unit = kgf/cm2
Minimum = 0
Maximum = 10
LowerNeedle = bc : #FF0000
UpperNeedle = mr : #00FF00
[BrakeIndicator]
Image = brake.bmp
Corner = 300, 50
Width = 16
[DigitalIndicator]
Number = digits.bmp
Corner = 400, 20
Size = 10, 12
[PressureGauge]
Center = 200, 200
Radius = 20
Unit = kgf/cm2
Maximum = 5
Step = 1
UpperNeedle = bp : #0000FF")

		' The expected values follow from the input. Maximum 10 and 5 kgf/cm2 become 980 and 490,
		' which is 98 times the value. The lower needle takes layer 8 and the upper needle layer
		' 9. The three speed digits step right by the digit width of 10 (400, 410, 420), and
		' Interval is the digit height of 12.
		Assert.Equal("Version 1.0

[This]
Resolution = 480
Left = 0
Top = -140
Right = 480
Bottom = 300
DaytimeImage = d3d\base.bmp
TransparentColor = #0000FF
Center = 240, 80
Origin = 240, -20

[PilotLamp]
Subject = true
Location = 80, 185
DaytimeImage = d3d\cover.bmp
TransparentColor = #0000FF
Layer = 10

[Needle]
Subject = bc
Location = 100, 200
DaytimeImage = d3d\prs_low.bmp
Color = #FF0000
TransparentColor = #000000
Origin = 32, 164
Layer = 8
Radius = 30
InitialAngle = -135
LastAngle = 135
Minimum = 0
Maximum = 980
NaturalFreq = 0

[Needle]
Subject = mr
Location = 100, 200
DaytimeImage = d3d\prs_up.bmp
Color = #00FF00
TransparentColor = #000000
Origin = 32, 164
Layer = 9
Radius = 30
InitialAngle = -135
LastAngle = 135
Minimum = 0
Maximum = 980
NaturalFreq = 0

[Needle]
Subject = bp
Location = 200, 200
DaytimeImage = d3d\prs_up.bmp
Color = #0000FF
TransparentColor = #000000
Origin = 32, 164
Layer = 9
Radius = 20
InitialAngle = -135
LastAngle = 135
Minimum = 0
Maximum = 490
NaturalFreq = 0

[DigitalNumber]
Subject = brake
Location = 300, 50
DaytimeImage = d3d\b-brake.bmp
TransparentColor = #0000FF
Layer = 2
Interval = 16

[DigitalNumber]
Subject = power
Location = 300, 50
DaytimeImage = d3d\p-brake.bmp
TransparentColor = #0000FF
Layer = 3
Interval = 16

[DigitalNumber]
Subject = kmphd2
Location = 400, 20
DaytimeImage = d3d\digits.bmp
TransparentColor = #0000FF
Layer = 6
Interval = 12

[DigitalNumber]
Subject = kmphd1
Location = 410, 20
DaytimeImage = d3d\digits.bmp
TransparentColor = #0000FF
Layer = 6
Interval = 12

[DigitalNumber]
Subject = kmphd0
Location = 420, 20
DaytimeImage = d3d\digits.bmp
TransparentColor = #0000FF
Layer = 6
Interval = 12", text)
		' Texture sides are padded up to powers of two. So 480 x 300 becomes 512 x 512, and cover
		' 40 x 30 becomes 64 x 32.
		Assert.Equal(New Size(512, 512), TextureSize("d3d/base.bmp"))
		Assert.Equal(New Size(64, 32), TextureSize("d3d/cover.bmp"))
		' Eight 16 x 16 brake frames stacked in a column give 128. The power texture has a blank
		' row plus 5 notches, 6 x 16 = 96, padded to 128.
		Assert.Equal(New Size(16, 128), TextureSize("d3d/b-brake.bmp"))
		Assert.Equal(New Size(16, 128), TextureSize("d3d/p-brake.bmp"))
		' A 10 x 120 digit strip pads to 16 x 128.
		Assert.Equal(New Size(16, 128), TextureSize("d3d/digits.bmp"))
		' Needle images are copied into the texture folder with no size check.
		Assert.True(File.Exists(Path.Combine(dir, "d3d", "prs_low.bmp")))
		Assert.True(File.Exists(Path.Combine(dir, "d3d", "prs_up.bmp")))
	End Sub

	<Fact>
	Public Sub ReadsJapaneseSection()
		Bmp("panel.bmp", 480, 200, Color.Gray)
		Bmp("prs_low.bmp", 64, 200, Color.Black)

		' Japanese section and key names map to the same entries as the English ones, and the
		' Japanese needle name becomes subject bc. The panel image defaults to panel.bmp when
		' [Panel] names no background.
		Dim text As String = Upgrade("[圧力計]
中心 = 120, 60
半径 = 25
下針 = ブレーキシリンダ : #FF0000
[Panel]
")

		Assert.Contains("[Needle]
Subject = bc
Location = 120, 60
DaytimeImage = d3d\prs_low.bmp
Color = #FF0000", text)
		Assert.Contains("Radius = 25", text)
	End Sub

	<Fact>
	Public Sub SubFolderAndPowerNotchCountChangeOutput()
		Bmp("panel.bmp", 480, 200, Color.Gray)
		Bmp("brake.bmp", 16 * 13, 16, Color.Red)

		Dim text As String = Upgrade("[BrakeIndicator]
Image = brake.bmp
Width = 16
", Sub(cfg)
		cfg.SubFolder = "tex"
		cfg.PowerNotchCount = 3
	End Sub)

		Assert.Contains("DaytimeImage = tex\panel.bmp", text)
		Assert.Contains("DaytimeImage = tex\b-brake.bmp", text)
		' 3 notches leave 10 brake frames (160 high, padded to 256) and 3 power rows below a blank
		' one (64 high).
		Assert.Equal(New Size(16, 256), TextureSize("tex/b-brake.bmp"))
		Assert.Equal(New Size(16, 64), TextureSize("tex/p-brake.bmp"))
		' With SubFolder set, nothing is written to the default d3d folder.
		Assert.False(Directory.Exists(Path.Combine(dir, "d3d")))
	End Sub

	<Fact>
	Public Sub ParsesCommentsCaseNamesAndColours()
		Bmp("base.bmp", 480, 200, Color.Gray)

		' This input checks several parsing rules at once. Comment lines and trailing comments are
		' dropped, keys match in any case, a background without an extension gets .bmp, and the
		' colour comes out in upper-case hex. Type = 1 turns the speedometer into a DigitalGauge
		' with angles of -120 to 120.
		Dim text As String = Upgrade("; a comment before the first header
[Panel] ; the panel
BackGround = base ; no extension
[SpeedoMeter]
CENTER = 200, 100 ; centre
Radius = 50
Needle = #12ab34
Type = 1
Maximum = 120
")

		Assert.Contains("DaytimeImage = d3d\base.bmp", text)
		Assert.Contains("[DigitalGauge]
Subject = kmph
Location = 200, 100
Color = #12AB34
Layer = 4
Radius = 50
InitialAngle = -120
LastAngle = 120
Minimum = 0
Maximum = 120", text)
		Assert.True(File.Exists(Path.Combine(dir, "d3d", "base.bmp")))
	End Sub

	<Fact>
	Public Sub UpgradeBakesGaugeFacesIntoPanel()
		Bmp("panel.bmp", 480, 200, Color.Gray)
		Bmp("prs_low.bmp", 64, 200, Color.Black)
		Bmp("lime.bmp", 40, 40, Color.Lime)
		Bmp("yellow.bmp", 40, 40, Color.Yellow)
		Bmp("white.bmp", 20, 20, Color.White)
		' The speedometer's face is red with a blue corner, which must leave the panel showing.
		Using bm As New Bitmap(40, 40), g As Graphics = Graphics.FromImage(bm)
			g.Clear(Color.Red)
			g.FillRectangle(Brushes.Blue, 0, 0, 10, 10)
			bm.Save(Path.Combine(dir, "red.bmp"), ImageFormat.Bmp)
		End Using

		' Each 40 x 40 face is drawn centred on its Center, and the lamp's TurnOff image is drawn
		' at its Corner.
		Upgrade("[Speedometer]
Background = red.bmp
Center = 100, 100
[PressureGauge]
Background = lime.bmp
Center = 200, 100
LowerNeedle = bc : #FF0000
[Watch]
Background = yellow.bmp
Center = 300, 100
[PilotLamp]
TurnOff = white.bmp
Corner = 400, 50
")

		Using panel As New Bitmap(Path.Combine(dir, "d3d", "panel.bmp"))
			Assert.Equal(Color.Red.ToArgb, panel.GetPixel(100, 100).ToArgb)
			Assert.Equal(Color.Lime.ToArgb, panel.GetPixel(200, 100).ToArgb)
			Assert.Equal(Color.Yellow.ToArgb, panel.GetPixel(300, 100).ToArgb)
			Assert.Equal(Color.White.ToArgb, panel.GetPixel(405, 55).ToArgb)
			' The blue corner spans 80 to 90 on both axes around centre 100. Blue is the
			' transparent colour, so the grey panel shows through at 85, 85.
			Assert.Equal(Color.Gray.ToArgb, panel.GetPixel(85, 85).ToArgb)
		End Using
	End Sub

	<Fact>
	Public Sub UpgradeRefusesNameOutsideTextureFolder()
		Directory.CreateDirectory(Path.Combine(dir, "sub"))
		Bmp("sub/panel.bmp", 480, 200, Color.Gray)
		Bmp("x.bmp", 16, 16, Color.White)
		File.WriteAllText(Path.Combine(dir, "sub", "panel.cfg"), "[PressureGauge]
Cover = ../x.bmp
")

		Using cfg As New CPanelCfg
			' No NeedleDirectory is set here, and ReadFromFile succeeds; the name ../x.bmp is only
			' rejected by Upgrade.
			cfg.ReadFromFile(Path.Combine(dir, "sub", "panel.cfg"))
			Assert.Throws(Of ArgumentException)(Sub() cfg.Upgrade(Path.Combine(dir, "sub", "panel2.cfg")))
		End Using
		' The refusal happens before any copy, so nothing escapes the texture folder.
		Assert.False(File.Exists(Path.Combine(dir, "sub", "x.bmp")))
	End Sub
End Class

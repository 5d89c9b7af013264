' Reads a sectioned text description of a cab panel and converts it into a new panel file plus
' padded bitmaps. ReadFromFile fills one private structure for each kind of element: the panel
' background, pressure gauges, speedometer, pilot lamp, watch, brake indicator and speed digits.
' It loads every referenced image from the config file's folder. Upgrade must run afterwards: it
' sets the output folder, composites the gauge backgrounds onto the panel bitmap, and writes a
' "Version 1.0" file whose sections refer to images saved or copied into that folder. Dispose
' releases the images that ReadFromFile loaded.
Imports System
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports parse.Parse

''' <summary>
''' Each instance holds its loaded images until Dispose, so one instance serves one ReadFromFile and
''' Upgrade pair.
''' </summary>
Public Class CPanelCfg
	Implements IDisposable
	Private Structure SPanel
		Public picture As Image
		Public filename As String
		Public center As Point
		Public origin As Point
	End Structure

	''' <summary>
	''' One shape serves the speedometer, each pressure gauge and the watch, and each reader fills
	''' only the fields it needs. After parsing, max and min already include the unit factor.
	''' </summary>
	Private Structure SGauge
		Public bgImage As Image
		Public back As String
		Public cover As String
		Public cvImage As Image
		Public x As Integer
		Public y As Integer
		Public rad As Integer
		Public max As Single
		Public min As Single
		Public unit As Integer
		Public zeropos As Integer
		Public digi As Boolean
		''' <summary>
		''' Next free slot in needle, so after parsing it equals the number of accepted needle
		''' lines.
		''' </summary>
		Public needleIdx As Integer
		Public needle() As SNeedle
	End Structure

	Private Structure SNeedle
		Public col As Color
		Public subject As String
		''' <summary>
		''' Holds LOWER or UPPER, and Upgrade writes it out unchanged as the needle's Layer value.
		''' </summary>
		Public layer As Integer
	End Structure

	Private Structure SPilot
		Public x As Integer
		Public y As Integer
		Public turnOn As String
		Public turnOff As String
		Public onImage As Image
		Public offImage As Image
	End Structure

	Private Structure SBrakeI
		Public picture As Image
		Public filename As String
		Public x As Integer
		Public y As Integer
		''' <summary>
		''' Width in pixels of one frame in the horizontal image strip, taken from the "width" key.
		''' </summary>
		Public Interval As Integer
	End Structure

	Private Structure SDigit
		Public picture As Image
		Public filename As String
		Public x As Integer
		Public y As Integer
		Public h As Integer
		Public w As Integer
	End Structure

	''' <summary>
	''' The numeric value is used as a multiplier in GaugeBlt: 0 draws at x, y and 1 shifts the
	''' image back by half its size.
	''' </summary>
	Private Enum ECentering
		None
		Center
	End Enum

	''' <summary>
	''' These serve both as needle-kind tags and as output layer numbers. The watch layers are also
	''' derived from UPPER.
	''' </summary>
	Private Const UPPER = 9
	Private Const LOWER = 8

	''' <summary>
	''' Read from the [view] section; each 1.0 moves the panel origin 480 pixels down.
	''' </summary>
	Private pitch As Single = 0

	''' <summary>
	''' Grows by one per pressure-gauge section. It stays Nothing when there are none, which
	''' CreatePanelImage, Upgrade and Dispose check.
	''' </summary>
	Private prsGauge() As SGauge
	Private speedometer As SGauge
	Private panel As SPanel
	Private watch As SGauge
	Private pilot As SPilot
	Private brakeI As SBrakeI
	Private Digit As SDigit

	''' <summary>
	''' Directory of the config file with a trailing separator; every image named in the config is
	''' loaded relative to it.
	''' </summary>
	Private srcFolder As String = String.Empty
	''' <summary>
	''' Source of the needle bitmaps (speed, prs_low, prs_up, hour, min, sec) that Upgrade copies
	''' into the output folder.
	''' </summary>
	Private inputDirectory As String = String.Empty
	''' <summary>
	''' Set only by Upgrade, so OutputPath and CreatePanelImage must not run before it.
	''' </summary>
	Private outputDirectory As String = String.Empty
	''' <summary>
	''' Kept with backslashes because it is written verbatim into the generated file; Upgrade
	''' converts it to the platform separator only for the disk path.
	''' </summary>
	Private textureFolder As String = "d3d\"
	''' <summary>
	''' Number of power frames at the start of the brake-indicator strip; every frame after them is
	''' a brake frame.
	''' </summary>
	Private notches As Integer = 5

	Public Property PowerNotchCount() As Integer
		Get
			Return notches
		End Get
		Set(ByVal Value As Integer)
			notches = Value
		End Set
	End Property

	Public Property NeedleDirectory() As String
		Get
			Return inputDirectory
		End Get
		Set(ByVal Value As String)
			inputDirectory = Value
			' A trailing separator is added so that Upgrade can append bare file names, for
			' example "needles" becomes "needles\" on Windows.
			If inputDirectory Like "*" & Path.DirectorySeparatorChar = False Then inputDirectory += Path.DirectorySeparatorChar
		End Set
	End Property

	Public Property SubFolder() As String
		Get
			Return textureFolder
		End Get
		Set(ByVal Value As String)
			textureFolder = Value
			' Always ends in a backslash, so generated DaytimeImage values read like
			' "d3d\panel.bmp".
			If textureFolder Like "*\" = False Then textureFolder += "\"
		End Set
	End Property

	''' <summary>
	''' Copies a bitmap to a device context and leaves every pixel of one color key untouched, which
	''' is how the blue background is made see-through.
	''' </summary>
	Private Declare Auto Function TransparentBlt Lib "msimg32.dll" (ByVal hdcDest As IntPtr, ByVal nXOriginDest As Integer, ByVal nYOriginDest As Integer, ByVal nWidthDest As Integer, ByVal nHeightDest As Integer, ByVal hdcSrc As IntPtr, ByVal nXOriginSrc As Integer, ByVal nYOriginSrc As Integer, ByVal nWidthSrc As Integer, ByVal nHeightSrc As Integer, ByVal crTransparent As Integer) As Boolean

	Private Declare Function CreateCompatibleDC Lib "gdi32" (ByVal hdc As IntPtr) As IntPtr
	Private Declare Function SelectObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr
	Private Declare Function DeleteDC Lib "gdi32" (ByVal hdc As IntPtr) As Boolean
	Private Declare Function DeleteObject Lib "gdi32" (ByVal hObject As IntPtr) As Boolean

	''' <summary>
	''' Draws img onto a scratch bitmap the size of the target, filled with blue, and then copies it
	''' over hdc with blue as the key. Only the image's own non-blue pixels change the target. Does
	''' nothing when img is Nothing.
	''' </summary>
	Private Sub GaugeBlt(ByVal hdc As IntPtr, ByVal w As Integer, ByVal h As Integer, ByVal img As Image, ByVal x As Integer, ByVal y As Integer, Optional ByVal centering As ECentering = ECentering.None)
		If img Is Nothing Then Return

		Dim g As Graphics
		Dim bm As New Bitmap(w, h)
		If img.HorizontalResolution > 0 Then bm.SetResolution(img.HorizontalResolution, img.VerticalResolution)
		g = Graphics.FromImage(bm)
		g.Clear(Color.Blue)
		' Multiplication binds tighter than integer division, so with Center a 100×80 image at
		' (200,150) is drawn from (150,110); with None it is drawn from (200,150).
		g.DrawImage(img, x - centering * img.Width \ 2, y - centering * img.Height \ 2)
		g.Dispose()

		Dim dcSrc As IntPtr = CreateCompatibleDC(hdc)
		Dim hbm As IntPtr = bm.GetHbitmap
		Dim oPrev As IntPtr = SelectObject(dcSrc, hbm)
		' The color key is a COLORREF laid out as 0x00BBGGRR, so 255 * 256^2 = 16711680 is pure
		' blue, the same as Color.Blue used in the Clear above.
		TransparentBlt(hdc, 0, 0, w, h, dcSrc, 0, 0, w, h, 255 * 256 ^ 2)
		' The original object must be selected back before the DC is deleted. The bitmap from
		' GetHbitmap is a separate GDI object that only DeleteObject frees.
		SelectObject(dcSrc, oPrev)
		DeleteDC(dcSrc)
		DeleteObject(hbm)
		bm.Dispose()
	End Sub

	''' <summary>
	''' Parses the config line by line. Each section handler consumes lines until the next "["
	''' header and leaves that header in data, so the outer loop can dispatch it without reading
	''' again. Keys are matched against lowercase English names and their Japanese equivalents. An
	''' image file that fails to load raises an exception out of this method.
	''' </summary>
	Public Sub ReadFromFile(ByVal filename As String)
		' Index 0 must exist before a "needle" key assigns a color; the watch needle defaults to
		' black.
		ReDim Preserve watch.needle(0)
		watch.needle(0).col = Color.Black
		ReDim Preserve speedometer.needle(0)

		Dim data As String
		Dim subject As String
		Dim value As String

		srcFolder = Path.GetDirectoryName(filename) & Path.DirectorySeparatorChar

		Dim line As Integer
		line = 0

		Dim file As Integer
		Dim n As Integer
		n = 0
		' Uses the legacy numbered-file API; the argument-less FileClose at the end closes it.
		file = FreeFile()
		FileOpen(file, filename, OpenMode.Input)
		' Lines before the first section header are skipped.
		Do
			line += 1
			data = LineInput(file)
		Loop Until Left(data, 1) = "[" Or EOF(file)
		data = InStatment(data)
		Do Until EOF(file)
			Select Case data.ToLower
				Case "[view]"
					Do Until EOF(file)
						line += 1
						data = LineInput(file)
						data = InStatment(data)
						If Left(data, 1) = "[" Then Exit Do
						SplitStatment(data, subject, value)
						Select Case subject
							Case "pitch"
								pitch = Val(value)
						End Select
					Loop
				Case "[panel]"
					Do Until EOF(file)
						line += 1
						data = LineInput(file)
						data = InStatment(data)
						If Left(data, 1) = "[" Then Exit Do
						SplitStatment(data, subject, value)
						Select Case subject
							Case "background"
								panel.filename = AddExtension(value, ".bmp")
								' Images load as soon as their key is read, so a missing file
								' fails during parsing rather than during Upgrade.
								panel.picture = Image.FromFile(srcFolder & panel.filename)
						End Select
					Loop
				Case "[圧力計]", "[pressuremeter]", _
					"[pressureindicator]", "[pressuregauge]"
					' n counts pressure-gauge sections read so far, and each new section gets its
					' own slot.
					ReDim Preserve prsGauge(n)
					With prsGauge(n)
						' Defaults used when the section gives no angle or unit.
						.zeropos = 45
						.unit = 1
						Do Until EOF(file)
							line += 1
							data = LineInput(file)
							data = InStatment(data)
							If Left(data, 1) = "[" Then
								' min and max are scaled by the unit factor once, when the next
								' header or the end of the file ends the block. This makes key
								' order inside the block irrelevant.
								.max = .max * .unit
								.min = .min * .unit
								Exit Do
							End If
							SplitStatment(data, subject, value)
							Select Case subject
								Case "背景", "background"
									.back = AddExtension(value, ".bmp")
									.bgImage = Image.FromFile(srcFolder & .back, False)
								Case "ふた", "cover"
									.cover = AddExtension(value, ".bmp")
									.cvImage = Image.FromFile(srcFolder & .cover)
								Case "中心", "center"
									.x = Val(RTrim(SplitLeft(value, ",")))
									.y = Val(LTrim(SplitRight(value, ",")))
								Case "半径", "radius"
									.rad = Val(value)
								Case "最大", "maximum"
									.max = Val(value)
								Case "最小", "minimum"
									.min = Val(value)
								Case "単位", "unit"
									Select Case value
										Case "kgf/cm2", "kg/cm2", _
											"kgf/cm^2", "kg/cm^2", "1"
											' This multiplies the range by 98, so "maximum = 10"
											' with unit kgf/cm2 becomes 980. Any other unit leaves
											' the numbers unchanged.
											.unit = &H62
										Case Else
											.unit = &H1
									End Select
								Case "角度", "angle"
									.zeropos = Val(value)
								Case "形態", "type"
									.digi = (Val(value) = 1)
								Case Else
									' Keys not listed above are treated as needle lines. The key
									' text taken from data picks the layer, a lower or upper
									' needle grows the array at needleIdx, and any other key is
									' skipped.
									If Len(data) Then
										' The needle kind is read from the raw line's key,
										' lowercased here, rather than from subject.
										Select Case RTrim(SplitLeft(data, "=")).ToLower
											Case "下針", "lowerhand", "lowerneedle"
												ReDim Preserve .needle(.needleIdx)
												.needle(.needleIdx).layer = LOWER
											Case "上針", "upperhand", "upperneedle"
												ReDim Preserve .needle(.needleIdx)
												.needle(.needleIdx).layer = UPPER
											Case Else
												' Continue Do moves to the next line of this gauge
												' block, so needleIdx does not advance for an
												' ignored key.
												Continue Do
										End Select
										Dim sbj As String
										' The value has the form "subject : color". An
										' unrecognized subject is stored as an empty string, and
										' Upgrade then writes no needle for it.
										sbj = RTrim(SplitLeft(value, ":"))
										Select Case sbj.ToLower
											Case "ブレーキシリンダ", "bc"
												.needle(.needleIdx).subject = "bc"
											Case "元空気溜め", "元空気ダメ", "mr"
												.needle(.needleIdx).subject = "mr"
											Case "直通管", "sap"
												.needle(.needleIdx).subject = "sap"
											Case "ブレーキ管", "制動管", "bp"
												.needle(.needleIdx).subject = "bp"
											Case "釣り合い空気溜め", "釣り合い空気ダメ", _
												"つりあい空気溜め", "ツリアイ空気ダメ", "er"
												.needle(.needleIdx).subject = "er"
											Case Else
												.needle(.needleIdx).subject = ""
										End Select
										.needle(.needleIdx).col = ToColorRgb(SplitRight(value, ":").TrimStart)
										.needleIdx += 1
									End If
							End Select
						Loop
						' Covers a block ended by end of file, where the header branch above never
						' ran.
						If Left(data, 1) <> "[" Then .max = .max * .unit : .min = .min * .unit
					End With
					n += 1
				Case "[速度計]", "[speedometer]", "[speedindicator]"
					With speedometer
						' No minimum key is read for the speedometer, so min is never set by this
						' section.
						.zeropos = 60
						Do Until EOF(file)
							line += 1
							data = LineInput(file)
							data = InStatment(data)
							If Left(data, 1) = "[" Then Exit Do
							SplitStatment(data, subject, value)
							Select Case subject
								Case "背景", "background"
									.back = AddExtension(value, ".bmp")
									.bgImage = Image.FromFile(srcFolder & .back, False)
								' The ATC keys are accepted and ignored here and in "atcradius"
								' below.
								Case "atc"
								Case "ふた", "cover"
									.cover = AddExtension(value, ".bmp")
									.cvImage = Image.FromFile(srcFolder & .cover)
								Case "中心", "center"
									.x = Val(RTrim(SplitLeft(value, ",")))
									.y = Val(LTrim(SplitRight(value, ",")))
								Case "針", "hand", "needle"
									' Uses slot 0, created at the top of this method.
									.needle(0).col = ToColorRgb(value)
								Case "半径", "radius"
									.rad = Val(value)
								Case "atc半径", "atcradius"
								Case "最大", "maximum"
									.max = Val(value)
								Case "角度", "angle"
									.zeropos = Val(value)
								Case "形態", "type"
									.digi = (Val(value) = 1)
							End Select
						Loop
					End With
				Case "[知らせ灯]", "[pilotlamp]"
					With pilot
						Do Until EOF(file)
							line += 1
							data = LineInput(file)
							data = InStatment(data)
							If Left(data, 1) = "[" Then Exit Do
							SplitStatment(data, subject, value)
							Select Case subject
								Case "点灯", "turnon"
									.turnOn = AddExtension(value, ".bmp")
									.onImage = Image.FromFile(srcFolder & .turnOn)
								Case "消灯", "turnoff"
									.turnOff = AddExtension(value, ".bmp")
									.offImage = Image.FromFile(srcFolder & .turnOff, False)
								Case "左上", "corner"
									.x = Val(RTrim(SplitLeft(value, ",")))
									.y = Val(LTrim(SplitRight(value, ",")))
							End Select
						Loop
					End With
				Case "[時計]", "[watch]"
					With watch
						Do Until EOF(file)
							line += 1
							data = LineInput(file)
							data = InStatment(data)
							If Left(data, 1) = "[" Then Exit Do
							SplitStatment(data, subject, value)
							Select Case subject
								Case "背景", "background"
									.back = AddExtension(value, ".bmp")
									.bgImage = Image.FromFile(srcFolder & .back, False)
								Case "半径", "radius"
									' The radius is parsed from the raw line's text after "="
									' rather than from value.
									.rad = Val(LTrim(SplitRight(data, "=")))
								Case "中心", "center"
									.x = Val(RTrim(SplitLeft(value, ",")))
									.y = Val(LTrim(SplitRight(value, ",")))
								Case "針", "hand", "needle"
									.needle(0).col = ToColorRgb(value)
							End Select
						Loop
					End With
				Case "[brakeindicator]"
					Do Until EOF(file)
						line += 1
						data = LineInput(file)
						data = InStatment(data)
						If Left(data, 1) = "[" Then Exit Do
						SplitStatment(data, subject, value)
						Select Case subject
							Case "image"
								brakeI.filename = AddExtension(value, ".bmp")
								brakeI.picture = Image.FromFile(srcFolder & brakeI.filename)
							Case "corner"
								brakeI.x = Val(RTrim(SplitLeft(value, ",")))
								brakeI.y = Val(LTrim(SplitRight(value, ",")))
							Case "width"
								brakeI.Interval = Val(value)
						End Select
					Loop
				Case "[digitalindicator]"
					Do Until EOF(file)
						line += 1
						data = LineInput(file)
						data = InStatment(data)
						If Left(data, 1) = "[" Then Exit Do
						SplitStatment(data, subject, value)
						Select Case subject
							Case "number"
								Digit.filename = AddExtension(value, ".bmp")
								Digit.picture = Image.FromFile(srcFolder & Digit.filename)
							Case "corner"
								Digit.x = Val(RTrim(SplitLeft(value, ",")))
								Digit.y = Val(LTrim(SplitRight(value, ",")))
							' w is the spacing between adjacent digits and h becomes the frame
							' Interval in Upgrade.
							Case "size"
								Digit.w = Val(RTrim(SplitLeft(value, ",")))
								Digit.h = Val(LTrim(SplitRight(value, ",")))
						End Select
					Loop
				' Unknown headers and stray lines are consumed one line at a time, so an
				' unrecognized section is skipped entirely.
				Case Else
					line += 1
					data = LineInput(file)
					data = InStatment(data)
			End Select
		Loop
		FileClose()

		' Without a [panel] background, panel.bmp in the config folder is assumed and must exist.
		If panel.picture Is Nothing Then
			panel.filename = "panel.bmp"
			panel.picture = Image.FromFile(srcFolder & panel.filename)
		End If
	End Sub

	''' <summary>
	''' Pads an image to power-of-two dimensions of at least 8, with the original at the top left
	''' and the extra area in blue. For example, 100×30 becomes 128×32. The caller owns and disposes
	''' the result.
	''' </summary>
	Private Function TrTex(ByVal imgSrc As Image) As Image
		Dim texW, texH, w, h As Integer
		Dim g As Graphics

		w = imgSrc.Width : h = imgSrc.Height
		texW = texsize(w) : texH = texsize(h)
		' A clone is returned even when no padding is needed, so the caller can dispose it without
		' disposing the image kept in the structure.
		If (w = texW) And (h = texH) Then Return CType(imgSrc.Clone, Image)

		Dim bm As New Bitmap(texW, texH)
		If imgSrc.HorizontalResolution > 0 Then bm.SetResolution(imgSrc.HorizontalResolution, imgSrc.VerticalResolution)
		g = Graphics.FromImage(bm)
		' Blue matches the TransparentColor written for these images, so the padding stays
		' invisible.
		g.Clear(Color.Blue)
		g.DrawImage(imgSrc, 0, 0)
		g.Dispose()

		Return bm
	End Function

	''' <summary>
	''' The source is a horizontal strip of frames, each bi.Interval pixels wide. Frames from notches
	''' onward become stacked brake frames. Frames 0 to notches-1 become power rows 1 to notches in
	''' reverse order, and row 0 stays blue.
	''' </summary>
	Private Sub TrBrakeI(ByVal bi As SBrakeI, ByRef imgPower As Bitmap, ByRef imgBrake As Bitmap)
		Dim g1, g2, g3 As Graphics
		Dim z As Integer
		Dim rows, h, n, ph As Integer
		Dim idx As Integer
		Dim bm3 As Bitmap

		' Example: a 700-pixel strip with Interval 50 has 14 frames, and with 5 notches n = 9
		' brake frames.
		n = bi.picture.Width \ bi.Interval - notches
		rows = notches + 1
		' Continuing the example with 20-pixel frames: z = 64, h = texsize(180) = 256 and ph =
		' texsize(120) = 128.
		z = texsize(bi.Interval)
		h = texsize(bi.picture.Height * n)
		ph = texsize(bi.picture.Height * rows)

		' Scratch bitmap exactly one frame in size; each DrawImage into it places a single frame,
		' clipping the rest of the strip.
		bm3 = New Bitmap(bi.Interval, bi.picture.Height)
		If bi.picture.HorizontalResolution > 0 Then bm3.SetResolution(bi.picture.HorizontalResolution, bi.picture.VerticalResolution)
		g3 = Graphics.FromImage(bm3)

		imgBrake = New Bitmap(z, h)
		If bi.picture.HorizontalResolution > 0 Then imgBrake.SetResolution(bi.picture.HorizontalResolution, bi.picture.VerticalResolution)
		g1 = Graphics.FromImage(imgBrake)
		g1.Clear(Color.Blue)

		idx = 0
		Do While idx < n
			' The negative offset shifts frame idx + notches into the one-frame bitmap bm3.
			g3.DrawImage(bi.picture, (-idx - notches) * bi.Interval, 0)
			' Brake frame idx is stacked at row idx, so row 0 holds the first frame after the
			' power frames.
			g1.DrawImage(bm3, 0, idx * bi.picture.Height)
			idx += 1
		Loop
		g1.Dispose()

		imgPower = New Bitmap(z, ph)
		If bi.picture.HorizontalResolution > 0 Then imgPower.SetResolution(bi.picture.HorizontalResolution, bi.picture.VerticalResolution)
		g2 = Graphics.FromImage(imgPower)
		g2.Clear(Color.Blue)

		idx = 1
		Do While idx < rows
			' Row idx gets source frame notches - idx. With 5 notches, row 1 shows frame 4 and row
			' 5 shows frame 0.
			g3.DrawImage(bi.picture, (idx - notches) * bi.Interval, 0)
			g2.DrawImage(bm3, 0, idx * bi.picture.Height)
			idx += 1
		Loop
		g2.Dispose()

		g3.Dispose()
		bm3.Dispose()
	End Sub

	''' <summary>
	''' Builds the daytime panel texture by baking the static art into the panel background: the
	''' speedometer face, every pressure-gauge face, the pilot lamp's off image and the watch face.
	''' Upgrade then reads center and origin computed from the panel height. Does nothing without a
	''' panel picture.
	''' </summary>
	Private Sub CreatePanelImage()
		If panel.picture Is Nothing Then Return

		Dim g As Graphics
		' Always 512 wide; 512 tall when the panel exceeds 256 pixels, otherwise 256.
		Dim bm As New Bitmap(512, IIf(panel.picture.Height > 256, 512, 256))
		If panel.picture.HorizontalResolution > 0 Then bm.SetResolution(panel.picture.HorizontalResolution, panel.picture.VerticalResolution)
		g = Graphics.FromImage(bm)
		g.Clear(Color.Blue)
		g.DrawImage(panel.picture, 0, 0)
		' GDI+ may not draw through g while this handle is held, so every blit goes through
		' GaugeBlt until ReleaseHdc.
		Dim hdc As IntPtr = g.GetHdc

		GaugeBlt(hdc, bm.Width, bm.Height, speedometer.bgImage, speedometer.x, speedometer.y, ECentering.Center)
		If prsGauge IsNot Nothing Then
			Dim idx As Integer
			For idx = 0 To UBound(prsGauge)
				GaugeBlt(hdc, bm.Width, bm.Height, prsGauge(idx).bgImage, prsGauge(idx).x, prsGauge(idx).y, ECentering.Center)
			Next
		End If
		' The off image is placed by its top-left corner, unlike the centered gauge faces; only
		' the on image later becomes a lamp.
		GaugeBlt(hdc, bm.Width, bm.Height, pilot.offImage, pilot.x, pilot.y, ECentering.None)
		GaugeBlt(hdc, bm.Width, bm.Height, watch.bgImage, watch.x, watch.y, ECentering.Center)

		g.ReleaseHdc(hdc)
		g.Dispose()

		' Replaces nothing in the source folder: the composite is written under the same name into
		' the output folder.
		bm.Save(OutputPath(panel.filename), ImageFormat.Bmp)
		bm.Dispose()

		' Example: a 480-pixel-high panel gives center (240, 260), and with pitch 0 an origin of
		' (240, 160).
		panel.center.X = 240
		panel.center.Y = panel.picture.Height - 220
		panel.origin.X = 240
		' With pitch 0.1 the same panel gets origin Y 160 + 48 = 208; CInt rounds any fraction.
		panel.origin.Y = CInt(panel.picture.Height - 320 + 480 * pitch)
	End Sub

	''' <summary>
	''' Rejects names that resolve outside outputDirectory, such as "..\x.bmp". The trailing
	''' separator keeps a sibling folder like "d3d2" from passing the prefix test.
	''' </summary>
	Private Function OutputPath(ByVal name As String) As String
		Dim basePath As String = Path.GetFullPath(outputDirectory)
		If Not basePath.EndsWith(Path.DirectorySeparatorChar) Then basePath &= Path.DirectorySeparatorChar
		Dim fullPath As String = Path.GetFullPath(outputDirectory & name)
		If Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
			Throw New ArgumentException("The file name must refer to a location inside the output folder: " & name)
		End If
		' Returns the plain concatenation; the normalized path is used only for the check.
		Return outputDirectory & name
	End Function

	''' <summary>
	''' Smallest power of two that is at least v and at least 8: 8 gives 8, 9 gives 16, 100 gives
	''' 128, and 0 or less gives 8.
	''' </summary>
	Private Function texsize(ByVal v As Integer) As Integer
		Dim i As Integer = 8
		Do While i < v
			i = i * 2
		Loop
		Return i
	End Function

	''' <summary>
	''' Writes the new panel file and all textures it refers to. ReadFromFile must have run first.
	''' The output folder is the target file's directory plus SubFolder, and CreatePanelImage runs
	''' only after that folder is set. Gauges with radius 0 are omitted, and sections are written in
	''' a fixed order: panel, speedometer, pressure gauges, watch, pilot lamp, brake indicator,
	''' digits.
	''' </summary>
	Public Sub Upgrade(ByVal filename As String)
		outputDirectory = Path.GetDirectoryName(filename) & Path.DirectorySeparatorChar & textureFolder.Replace("\"c, Path.DirectorySeparatorChar)
		Directory.CreateDirectory(outputDirectory)

		' FileMode.Create truncates an existing file.
		Dim fs As New FileStream(filename, FileMode.Create)
		Dim sw As New StreamWriter(fs)
		sw.WriteLine("Version 1.0")

		' Must come before the [This] lines because it computes panel.center and panel.origin.
		CreatePanelImage()

		sw.WriteLine()
		sw.WriteLine("[This]")
		sw.WriteLine("Resolution = 480")
		sw.WriteLine("Left = 0")
		' With center Y 260 this writes Top = 40 and Bottom = 480, a 440-pixel band.
		sw.WriteLine("Top = " & CStr(panel.center.Y - 220))
		sw.WriteLine("Right = 480")
		sw.WriteLine("Bottom = " & CStr(panel.center.Y + 220))
		sw.WriteLine("DaytimeImage = " & textureFolder & panel.filename)
		sw.WriteLine("TransparentColor = #0000FF")
		sw.WriteLine("Center = " & CStr(panel.center.X) & ", " & CStr(panel.center.Y))
		sw.WriteLine("Origin = " & CStr(panel.origin.X) & ", " & CStr(panel.origin.Y))

		Dim idx1 As Integer, iimg As Image
		Dim idx2 As Integer
		With speedometer
			If .rad <> 0 Then
				If .cvImage IsNot Nothing Then
					iimg = TrTex(.cvImage)
					iimg.Save(OutputPath(.cover), ImageFormat.Bmp)
					iimg.Dispose()

					sw.WriteLine()
					sw.WriteLine("[PilotLamp]")
					sw.WriteLine("Subject = true")
					' The cover is centered on the gauge: a 200×200 cover at (240,300) is placed
					' at (140,200).
					sw.WriteLine("Location = " & CStr(.x - .cvImage.Width \ 2) & ", " & CStr(.y - .cvImage.Height \ 2))
					sw.WriteLine("DaytimeImage = " & textureFolder & .cover)
					sw.WriteLine("TransparentColor = #0000FF")
				End If
				If .digi Then
					' No new header precedes this Layer line, so it belongs to the cover's
					' [PilotLamp] section and puts the cover above the digital gauge on layer 4.
					If .cvImage IsNot Nothing Then sw.WriteLine("Layer = 5")

					sw.WriteLine()
					sw.WriteLine("[DigitalGauge]")
					sw.WriteLine("Subject = kmph")
					sw.WriteLine("Location = " & CStr(.x) & ", " & CStr(.y))
					sw.WriteLine("Color = " & HexColor(.needle(0).col))
					sw.WriteLine("Layer = 4")
					sw.WriteLine("Radius = " & CStr(.rad))
					' Angles are symmetric around the top: the default zeropos of 60 gives -120 to
					' 120.
					sw.WriteLine("InitialAngle = " & CStr(-180 + .zeropos))
					sw.WriteLine("LastAngle = " & CStr(180 - .zeropos))
					sw.WriteLine("Minimum = " & CStr(.min))
					sw.WriteLine("Maximum = " & CStr(.max))
					sw.WriteLine("Step = 2")
				Else
					' Likewise sets the cover's layer to 10, above the needle on layer 9.
					If .cvImage IsNot Nothing Then sw.WriteLine("Layer = 10")

					' The needle bitmap comes from NeedleDirectory rather than the config folder.
					FileCopy(inputDirectory & "speed.bmp", outputDirectory & "speed.bmp")
					sw.WriteLine()
					sw.WriteLine("[Needle]")
					sw.WriteLine("Subject = kmph")
					sw.WriteLine("Location = " & CStr(.x) & ", " & CStr(.y))
					sw.WriteLine("DaytimeImage = " & textureFolder & "speed.bmp")
					sw.WriteLine("Color = " & HexColor(.needle(0).col))
					sw.WriteLine("TransparentColor = #000000")
					sw.WriteLine("Origin = 16, 225")
					sw.WriteLine("Layer = 9")
					sw.WriteLine("Radius = " & CStr(.rad))
					sw.WriteLine("InitialAngle = " & CStr(-180 + .zeropos))
					sw.WriteLine("LastAngle = " & CStr(180 - .zeropos))
					sw.WriteLine("Minimum = " & CStr(.min))
					sw.WriteLine("Maximum = " & CStr(.max))
					sw.WriteLine("NaturalFreq = 6.3")
					sw.WriteLine("DampingRatio = 0.5")
				End If
			End If
		End With

		If prsGauge IsNot Nothing Then
			For idx1 = 0 To UBound(prsGauge)
				With prsGauge(idx1)
					If .cvImage IsNot Nothing Then
						iimg = TrTex(.cvImage)
						iimg.Save(OutputPath(.cover), ImageFormat.Bmp)
						iimg.Dispose()

						sw.WriteLine()
						sw.WriteLine("[PilotLamp]")
						sw.WriteLine("Subject = true")
						sw.WriteLine("Location = " & CStr(.x - .cvImage.Width \ 2) & ", " & CStr(.y - .cvImage.Height \ 2))
						sw.WriteLine("DaytimeImage = " & textureFolder & .cover)
						sw.WriteLine("TransparentColor = #0000FF")
					End If

					If .digi Then
						If .cvImage IsNot Nothing Then sw.WriteLine("Layer = 5")

						sw.WriteLine()
						sw.WriteLine("[DigitalGauge]")
						' A digital pressure gauge shows only its first needle's subject and
						' color.
						sw.WriteLine("Subject = " & .needle(0).subject)
						sw.WriteLine("Location = " & CStr(.x) & ", " & CStr(.y))
						sw.WriteLine("Color = " & HexColor(.needle(0).col))
						sw.WriteLine("Layer = 4")
						sw.WriteLine("Radius = " & CStr(.rad))
						sw.WriteLine("InitialAngle = " & CStr(-180 + .zeropos))
						sw.WriteLine("LastAngle = " & CStr(180 - .zeropos))
						sw.WriteLine("Minimum = " & CStr(.min))
						sw.WriteLine("Maximum = " & CStr(.max))
						sw.WriteLine("Step = 10")
					Else
						If .cvImage IsNot Nothing Then sw.WriteLine("Layer = 10")
						For idx2 = 0 To UBound(.needle)
							' Needles whose subject was not recognized during parsing are left
							' out.
							If .needle(idx2).subject.Length = 0 Then Continue For

							sw.WriteLine()
							sw.WriteLine("[Needle]")
							sw.WriteLine("Subject = " & .needle(idx2).subject)
							sw.WriteLine("Location = " & CStr(.x) & ", " & CStr(.y))
							If .needle(idx2).layer = LOWER Then
								FileCopy(inputDirectory & "prs_low.bmp", outputDirectory & "prs_low.bmp")
								sw.WriteLine("DaytimeImage = " & textureFolder & "prs_low.bmp")
							Else
								FileCopy(inputDirectory & "prs_up.bmp", outputDirectory & "prs_up.bmp")
								sw.WriteLine("DaytimeImage = " & textureFolder & "prs_up.bmp")
							End If
							sw.WriteLine("Color = " & HexColor(.needle(idx2).col))
							sw.WriteLine("TransparentColor = #000000")
							sw.WriteLine("Origin = 32, 164")
							' Writes 8 or 9, both below the cover's layer 10.
							sw.WriteLine("Layer = " & CStr(.needle(idx2).layer))
							sw.WriteLine("Radius = " & CStr(.rad))
							sw.WriteLine("InitialAngle = " & CStr(-180 + .zeropos))
							sw.WriteLine("LastAngle = " & CStr(180 - .zeropos))
							sw.WriteLine("Minimum = " & CStr(.min))
							sw.WriteLine("Maximum = " & CStr(.max))
							sw.WriteLine("NaturalFreq = 0")
						Next idx2
					End If
				End With
			Next idx1
		End If

		With watch
			If .rad <> 0 Then
				' Writes three needles for hour, minute and second, all sharing the watch center,
				' radius and color.
				For idx1 = 0 To 2
					sw.WriteLine()
					sw.WriteLine("[Needle]")
					sw.WriteLine("Location = " & CStr(.x) & ", " & CStr(.y))
					Select Case idx1
						Case 0
							FileCopy(inputDirectory & "hour.bmp", outputDirectory & "hour.bmp")
							sw.WriteLine("Subject = hour")
							sw.WriteLine("DaytimeImage = " & textureFolder & "hour.bmp")
						Case 1
							FileCopy(inputDirectory & "min.bmp", outputDirectory & "min.bmp")
							sw.WriteLine("Subject = min")
							sw.WriteLine("DaytimeImage = " & textureFolder & "min.bmp")
						Case Else
							FileCopy(inputDirectory & "sec.bmp", outputDirectory & "sec.bmp")
							sw.WriteLine("Subject = sec")
							sw.WriteLine("DaytimeImage = " & textureFolder & "sec.bmp")
					End Select
					sw.WriteLine("Color = " & HexColor(.needle(0).col))
					sw.WriteLine("TransparentColor = #000000")
					sw.WriteLine("Origin = 32, 165")
					' Gives layers 7, 8 and 9, so the second hand is drawn on top.
					sw.WriteLine("Layer = " & CStr(idx1 + UPPER - 2))
					sw.WriteLine("Radius = " & CStr(.rad))
					sw.WriteLine("InitialAngle = 0")
					sw.WriteLine("LastAngle = 360")
					If idx1 = 0 Then
						sw.WriteLine("Minimum = 0")
						sw.WriteLine("Maximum = 12")
					Else
						sw.WriteLine("Minimum = 0")
						sw.WriteLine("Maximum = 60")
					End If
					If idx1 = 2 Then
						sw.WriteLine("NaturalFreq = 63")
						sw.WriteLine("DampingRatio = 0.5")
					Else
						sw.WriteLine("NaturalFreq = 0")
					End If
				Next idx1
			End If
		End With

		' Only the on image is exported, because the off image is already part of the panel
		' texture.
		If pilot.onImage IsNot Nothing Then
			iimg = TrTex(pilot.onImage)
			iimg.Save(OutputPath(pilot.turnOn), ImageFormat.Bmp)
			iimg.Dispose()

			sw.WriteLine()
			sw.WriteLine("[PilotLamp]")
			sw.WriteLine("Subject = door")
			sw.WriteLine("Location = " & CStr(pilot.x) & ", " & CStr(pilot.y))
			sw.WriteLine("DaytimeImage = " & textureFolder & pilot.turnOn)
			sw.WriteLine("TransparentColor = #0000FF")
			sw.WriteLine("Layer = 1")
		End If

		Dim imgPower As Image, imgBrake As Image
		If brakeI.picture IsNot Nothing Then
			' Produces two textures from one strip, saved with "b-" and "p-" prefixes to the
			' source file name.
			TrBrakeI(brakeI, imgPower, imgBrake)
			imgBrake.Save(OutputPath("b-" & brakeI.filename), ImageFormat.Bmp)
			imgBrake.Dispose()

			sw.WriteLine()
			sw.WriteLine("[DigitalNumber]")
			sw.WriteLine("Subject = brake")
			sw.WriteLine("Location = " & CStr(brakeI.x) & ", " & CStr(brakeI.y))
			sw.WriteLine("DaytimeImage = " & textureFolder & "b-" & brakeI.filename)
			sw.WriteLine("TransparentColor = #0000FF")
			sw.WriteLine("Layer = 2")
			' Frames are stacked vertically in the output, so one frame's height is the step
			' between values.
			sw.WriteLine("Interval = " & CStr(brakeI.picture.Height))

			imgPower.Save(OutputPath("p-" & brakeI.filename), ImageFormat.Bmp)
			imgPower.Dispose()

			sw.WriteLine()
			sw.WriteLine("[DigitalNumber]")
			sw.WriteLine("Subject = power")
			sw.WriteLine("Location = " & CStr(brakeI.x) & ", " & CStr(brakeI.y))
			sw.WriteLine("DaytimeImage = " & textureFolder & "p-" & brakeI.filename)
			sw.WriteLine("TransparentColor = #0000FF")
			sw.WriteLine("Layer = 3")
			sw.WriteLine("Interval = " & CStr(brakeI.picture.Height))
		End If

		If Digit.picture IsNot Nothing Then
			Dim bm As Image = TrTex(Digit.picture)
			bm.Save(OutputPath(Digit.filename), ImageFormat.Bmp)
			bm.Dispose()

			' Writes three digit positions, from kmphd2 on the left to kmphd0 on the right,
			' sharing one digit texture.
			For idx1 = 0 To 2
				sw.WriteLine()
				sw.WriteLine("[DigitalNumber]")
				sw.WriteLine("Subject = kmphd" & CStr(2 - idx1))
				' With x = 100 and w = 16, the digits sit at 100, 116 and 132.
				sw.WriteLine("Location = " & CStr(Digit.x + idx1 * Digit.w) & ", " & CStr(Digit.y))
				sw.WriteLine("DaytimeImage = " & textureFolder & Digit.filename)
				sw.WriteLine("TransparentColor = #0000FF")
				sw.WriteLine("Layer = 6")
				sw.WriteLine("Interval = " & CStr(Digit.h))
			Next idx1
		End If

		' Closing the writer flushes it and closes the underlying FileStream.
		sw.Close()
	End Sub

	''' <summary>
	''' Releases the images ReadFromFile loaded; the structures still reference them afterwards, so
	''' the instance should not be used again.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		If Digit.picture IsNot Nothing Then Digit.picture.Dispose()
		If brakeI.picture IsNot Nothing Then brakeI.picture.Dispose()
		If watch.bgImage IsNot Nothing Then watch.bgImage.Dispose()
		If pilot.onImage IsNot Nothing Then pilot.onImage.Dispose()
		If pilot.offImage IsNot Nothing Then pilot.offImage.Dispose()
		If speedometer.cvImage IsNot Nothing Then speedometer.cvImage.Dispose()
		If speedometer.bgImage IsNot Nothing Then speedometer.bgImage.Dispose()
		If prsGauge IsNot Nothing Then
			For Each v As SGauge In prsGauge
				If v.cvImage IsNot Nothing Then v.cvImage.Dispose()
				If v.bgImage IsNot Nothing Then v.bgImage.Dispose()
			Next
		End If
		If panel.picture IsNot Nothing Then panel.picture.Dispose()
	End Sub
End Class

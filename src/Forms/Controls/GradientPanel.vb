' Paints a Panel with a configurable background, either a two-colour linear gradient or a
' five-stop blend topped by a translucent highlight, then draws plain text, a title, a
' word-wrapped body, an optional image, a tinted overlay and borders over it. Most appearance
' setters store their value in a backing field and call Invalidate, so OnPaint reads all state
' fresh on each repaint and is the one place drawing happens. Three buttons sit along the
' top-right edge. Their text setters show or hide them, and UpdateButtonPositions, which also runs
' on every Resize, lays them out right to left and re-applies the shared FlatStyle. Button clicks
' are re-raised as the panel's own events, and SetupDefaultButtons, called once the panel is on a
' form, assigns the form's accept and cancel buttons.
Imports System
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Xml.Serialization

Namespace Forms.Controls
    <DefaultProperty("Title"), DefaultEvent("Button2Clicked"), XmlType("Controls.GradientPanel")>
    Partial Public Class GradientPanel
        Inherits Panel

        ''' <summary>
        ''' Brushes are held in these fields only during a single OnPaint call. Each paint builds a
        ''' new one and disposes it before returning, so nothing else should read them.
        ''' </summary>
        Private gradientBackground As Drawing2D.LinearGradientBrush
        Private gradientHighlight As Drawing2D.LinearGradientBrush
        ''' <summary>
        ''' One ColorBlend object serves both the Vista and MSE styles. OnPaint replaces it on every
        ''' paint and pairs it with one of the two position arrays below.
        ''' </summary>
        Private blendVista As Drawing2D.ColorBlend
        ''' <summary>
        ''' Stop positions for the five-colour blend, as fractions of the brush length. As with any
        ''' ColorBlend, they must start at 0, end at 1 and have as many entries as the five colours
        ''' OnPaint supplies.
        ''' </summary>
        Private positionsVista() As Single
        Private positionsMse() As Single

        ''' <summary>
        ''' Raised from the inner buttons' Click handlers with the clicked button as sender, so a
        ''' form handles these panel events rather than wiring the buttons itself.
        ''' </summary>
        Public Event Button1Clicked(ByVal sender As Object, ByVal e As EventArgs)
        Public Event Button2Clicked(ByVal sender As Object, ByVal e As EventArgs)
        Public Event Button3Clicked(ByVal sender As Object, ByVal e As EventArgs)

        ''' <summary>
        ''' Sets the values that the DefaultValue attributes name where no field initialiser does.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            ' Colour, font and string fields get their starting values here rather than at their
            ' declarations. _body must start non-null because OnPaint reads _body.Length with no
            ' null check.
            _startColor = Color.White
            _middleColor = SystemColors.ScrollBar
            _endColor = Color.FromArgb(230, 230, 230)
            _highlightColor = Color.White
            _highlightAlpha = 200
            _highlightBottom = 4
            _overlayColour = Color.White
            _textShadowColor = Color.Black
            _textColor = Color.Black
            _text = ""
            _flatStyle = FlatStyle.Standard
            _titleColor = SystemColors.ControlText
            _titleFont = New Font("Arial", 8.25!)
            _title = ""
            _body = ""
            _borderHighlight = SystemColors.ControlDark
            _borderLowlight = SystemColors.ControlLightLight
            _button1Text = ""
            _button2Text = ""
            _button3Text = ""
            _borderColor = Color.Black
            ' Vista stops, worked on a brush 200 pixels long: the start colour fades into the
            ' middle colour by x=60, stays solid to x=140, then fades to the end colour at x=200.
            positionsVista = New Single() {0.0!, 0.3!, 0.5!, 0.7!, 1.0!}
            ' MSE stops cluster at the centre. On a 100-pixel vertical span, the blend reaches the
            ' middle colour at 45, holds it to 55 and fades to the end colour over the last 45
            ' pixels, giving a narrow band.
            positionsMse = New Single() {0.0!, 0.45!, 0.5!, 0.55!, 1.0!}
            ' Every resize re-runs the button layout so Button1 stays 6 pixels from the right edge
            ' and the others keep their spacing.
            AddHandler Me.Resize, AddressOf GradientPanel_Resize
        End Sub

#Region "Vars"

        <DefaultValue(False), Category(""), Description(""), Browsable(True)> _
        Public Property CenterBody As Boolean
            Get
                Return _centerBody
            End Get
            Set(ByVal value As Boolean)
                _centerBody = value
                Me.Invalidate()
            End Set
        End Property

        Private _centerBody As Boolean

        <DefaultValue(GetType(Color), "White"), Category(""), Description(""), Browsable(True)> _
        Public Property StartColor As Color
            Get
                Return _startColor
            End Get
            Set(ByVal value As Color)
                _startColor = value
                Me.Invalidate()
            End Set
        End Property

        Private _startColor As Color

        <DefaultValue(GetType(SystemColors), "ScrollBar"), Category(""), Description(""), Browsable(True)> _
        Public Property MiddleColor As Color
            Get
                Return _middleColor
            End Get
            Set(ByVal value As Color)
                _middleColor = value
                Me.Invalidate()
            End Set
        End Property

        Private _middleColor As Color

        <DefaultValue("230,230,230"), Category(""), Description(""), Browsable(True)> _
        Public Property EndColor As Color
            Get
                Return _endColor
            End Get
            Set(ByVal value As Color)
                _endColor = value
                Me.Invalidate()
            End Set
        End Property

        Private _endColor As Color

        <DefaultValue(GetType(Color), "White"), Category(""), Description(""), Browsable(True)> _
        Public Property HighlightColor As Color
            Get
                Return _highlightColor
            End Get
            Set(ByVal value As Color)
                _highlightColor = value
                Me.Invalidate()
            End Set
        End Property

        Private _highlightColor As Color

        ''' <summary>
        ''' Used as the alpha channel of the highlight's starting colour. Color.FromArgb accepts
        ''' only 0 to 255, so other values throw during the next paint.
        ''' </summary>
        <DefaultValue(200), Category(""), Description("The strength of the highlight when PanelStyle is set to Vista. Range 0 - 255. Default is 200."), Browsable(True)> _
        Public Property HighlightAlpha As Integer
            Get
                Return _highlightAlpha
            End Get
            Set(ByVal value As Integer)
                _highlightAlpha = value
                Me.Invalidate()
            End Set
        End Property

        Private _highlightAlpha As Integer

        ''' <summary>
        ''' Pixels cut from the bottom of the highlight fill, which would otherwise reach half the
        ''' panel height. OnPaint has a worked example.
        ''' </summary>
        <DefaultValue(4), Category(""), Description(""), Browsable(True)> _
        Public Property HighlightBottom As Integer
            Get
                Return _highlightBottom
            End Get
            Set(ByVal value As Integer)
                _highlightBottom = value
                Me.Invalidate()
            End Set
        End Property

        Private _highlightBottom As Integer


        ''' <summary>
        ''' Only the Normal style uses this direction. The Vista brush always runs horizontally and
        ''' the MSE brush vertically.
        ''' </summary>
        <DefaultValue(GetType(LinearGradientMode), "Horizontal")> _
        Public Property GradientDirection As LinearGradientMode
            Get
                Return _GradientDirection
            End Get
            Set(ByVal value As LinearGradientMode)
                _GradientDirection = value
                Me.Invalidate()
            End Set
        End Property

        Private _GradientDirection As LinearGradientMode


        ''' <summary>
        ''' OnPaint rotates the background brush by this many degrees only when the value is above
        ''' zero, so zero and negative values both leave the gradient unrotated.
        ''' </summary>
        <DefaultValue(0), Category("Appearance"), Description(""), Browsable(True)> _
        Public Property GradientAngle As Integer
            Get
                Return _gradientAngle
            End Get
            Set(ByVal value As Integer)
                _gradientAngle = value
                Me.Invalidate()
            End Set
        End Property

        Private _gradientAngle As Integer

        <DefaultValue(GetType(Color), "White"), Category(""), Description(""), Browsable(True)> _
        Public Property OverlayColour As Color
            Get
                Return _overlayColour
            End Get
            Set(ByVal value As Color)
                _overlayColour = value
                Me.Invalidate()
            End Set
        End Property

        Private _overlayColour As Color

        ''' <summary>
        ''' Alpha of a solid wash painted over everything except the borders. A value of 0 skips the
        ''' wash entirely, and, like HighlightAlpha, it must stay within 0 to 255.
        ''' </summary>
        <DefaultValue(0), Category(""), Description(""), Browsable(True)> _
        Public Property OverlayAlpha As Integer
            Get
                Return _overlayAlpha
            End Get
            Set(ByVal value As Integer)
                _overlayAlpha = value
                Me.Invalidate()
            End Set
        End Property

        Private _overlayAlpha As Integer

        <DefaultValue(GetType(Color), "Black"), Category(""), Description(""), Browsable(True)> _
        Public Property TextShadowColor As Color
            Get
                Return _textShadowColor
            End Get
            Set(ByVal value As Color)
                _textShadowColor = value
                Me.Invalidate()
            End Set
        End Property

        Private _textShadowColor As Color

        <DefaultValue(GetType(Color), "Black")> _
        Public Property TextColor As Color
            Get
                Return _textColor
            End Get
            Set(ByVal value As Color)
                _textColor = value
                Me.Invalidate()
            End Set
        End Property

        Private _textColor As Color

        <DefaultValue("")> _
        Public Property TextString As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                _text = value
                Me.Invalidate()
            End Set
        End Property

        Private _text As String

        ''' <summary>
        ''' Unlike most setters here, this one does not repaint the panel. It pushes the style to
        ''' whichever buttons exist, and UpdateButtonPositions re-applies the stored value on every
        ''' layout.
        ''' </summary>
        <DefaultValue(GetType(FlatStyle), "Standard"), Category("Appearance"), Description(""), Browsable(True)> _
        Public Property FlatStyle As FlatStyle
            Get
                Return _flatStyle
            End Get
            Set(ByVal value As FlatStyle)
                _flatStyle = value
                If Not Button1 Is Nothing Then Button1.FlatStyle = _flatStyle
                If Not Button2 Is Nothing Then Button2.FlatStyle = _flatStyle
                If Not Button3 Is Nothing Then Button3.FlatStyle = _flatStyle
            End Set
        End Property

        Private _flatStyle As FlatStyle

        ''' <summary>
        ''' Chooses how OnPaint builds the background brush. Vista and MSE also get the translucent
        ''' highlight over the top half of the panel.
        ''' </summary>
        Public Enum GradientStyle
            Normal
            Vista
            MSE
        End Enum

        <DefaultValue(GetType(GradientStyle), "Normal"), Category("Appearance"), Description("Gets or sets the style that the panel as a whole should be rendered in. Default is Normal."), Browsable(True)> _
        Public Property PanelStyle As GradientStyle
            Get
                Return _panelStyle
            End Get
            Set(ByVal value As GradientStyle)
                _panelStyle = value
                Me.Invalidate()
            End Set
        End Property

        Private _panelStyle As GradientStyle

        <DefaultValue(GetType(StringAlignment), "Center")> _
        Public Property VerticalAlignment As StringAlignment
            Get
                Return _verticalAlignment
            End Get
            Set(ByVal value As StringAlignment)
                _verticalAlignment = value
                Me.Invalidate()
            End Set
        End Property

        Private _verticalAlignment As StringAlignment = StringAlignment.Center

        <DefaultValue(GetType(StringAlignment), "Center")> _
        Public Property HorizontalAlignment As StringAlignment
            Get
                Return _horizontalAlignment
            End Get
            Set(ByVal value As StringAlignment)
                _horizontalAlignment = value
                Me.Invalidate()
            End Set
        End Property

        Private _horizontalAlignment As StringAlignment = StringAlignment.Center

        <DefaultValue(GetType(System.Drawing.Text.TextRenderingHint), "SystemDefault"), Category(""), Description(""), Browsable(True)> _
        Public Property TextRenderingHint As System.Drawing.Text.TextRenderingHint
            Get
                Return _textRenderingHint
            End Get
            Set(ByVal value As System.Drawing.Text.TextRenderingHint)
                _textRenderingHint = value
                Me.Invalidate()
            End Set
        End Property

        Private _textRenderingHint As System.Drawing.Text.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SystemDefault

        ''' <summary>
        ''' Bit flags, so sides combine: Top Or Bottom is 5. OnPaint tests each bit on its own and
        ''' draws one 3D line per set side using BordersStyle.
        ''' </summary>
        <XmlType("Controls.GradientPanel.BordersFlag"), Flags()> _
        Public Enum BordersFlag
            None = 0
            Top = 1
            Right = 2
            Bottom = 4
            Left = 8
        End Enum

        <DefaultValue(GetType(BordersFlag), "None"), Category(""), Description(""), Browsable(True)> _
        Public Property Borders As BordersFlag
            Get
                Return _borders
            End Get
            Set(ByVal value As BordersFlag)
                _borders = value
                Me.Invalidate()
            End Set
        End Property

        Private _borders As BordersFlag = BordersFlag.None

        ''' <summary>
        ''' Applies to the per-side lines chosen by Borders, not to BorderStyle. The single-width
        ''' styles listed in OnPaint move the bottom line up by 1 pixel instead of 2.
        ''' </summary>
        <DefaultValue(GetType(Border3DStyle), "Etched"), Category(""), Description(""), Browsable(True)> _
        Public Property BordersStyle As Border3DStyle
            Get
                Return _bordersStyle
            End Get
            Set(ByVal value As Border3DStyle)
                _bordersStyle = value
                Me.Invalidate()
            End Set
        End Property

        Private _bordersStyle As Border3DStyle = Border3DStyle.Etched

        <DefaultValue(True), Category(""), Description(""), Browsable(True)> _
        Public Property DisplayGradient As Boolean
            Get
                Return _displayGradient
            End Get
            Set(ByVal value As Boolean)
                _displayGradient = value
                Me.Invalidate()
            End Set
        End Property

        Private _displayGradient As Boolean = True

        <DefaultValue(False), Category(""), Description(""), Browsable(True)> _
        Public Property Text3D As Boolean
            Get
                Return _text3D
            End Get
            Set(ByVal value As Boolean)
                _text3D = value
                Me.Invalidate()
            End Set
        End Property

        Private _text3D As Boolean = False

        ''' <summary>
        ''' Top-left point of the title. The body rectangle is also measured from this point.
        ''' </summary>
        <DefaultValue(GetType(Point), "74,10"), Category(""), Description(""), Browsable(True)> _
        Public Property TitleBodyOffset As Point
            Get
                Return _titleBodyOffset
            End Get
            Set(ByVal value As Point)
                _titleBodyOffset = value
                Me.Invalidate()
            End Set
        End Property

        Private _titleBodyOffset As Point = New Point(74, 10)

        <DefaultValue(GetType(SystemColors), "ControlText"), Category(""), Description(""), Browsable(True)> _
        Public Property TitleColor As Color
            Get
                Return _titleColor
            End Get
            Set(ByVal value As Color)
                _titleColor = value
                Me.Invalidate()
            End Set
        End Property

        Private _titleColor As Color

        <DefaultValue(GetType(Font), "Arial"), Category(""), Description(""), Browsable(True)> _
        Public Property TitleFont As Font
            Get
                Return _titleFont
            End Get
            Set(ByVal value As Font)
                _titleFont = value
                Me.Invalidate()
            End Set
        End Property

        Private _titleFont As Font

        <DefaultValue(""), Category(""), Description(""), Browsable(True)> _
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                _title = value
                Me.Invalidate()
            End Set
        End Property

        Private _title As String

        <DefaultValue(""), Category(""), Description(""), Browsable(True)> _
        Public Property Body As String
            Get
                Return _body
            End Get
            Set(ByVal value As String)
                ' A "|" in the value becomes a line break, so a single designer string can hold
                ' several lines. Nothing clears the body.
                _body = If(value, "").Replace("|", vbCrLf)
                Me.Invalidate()
            End Set
        End Property

        Private _body As String

        ''' <summary>
        ''' Shifts the body rectangle. With the defaults the body starts at x = 74 + 10 + 0 = 84 and
        ''' sits 5 pixels higher than it would with a zero offset.
        ''' </summary>
        <DefaultValue(GetType(Point), "0,-5"), Category(""), Description(""), Browsable(True)> _
        Public Property BodyOffset As Point
            Get
                Return _bodyOffset
            End Get
            Set(ByVal value As Point)
                _bodyOffset = value
                Me.Invalidate()
            End Set
        End Property

        Private _bodyOffset As Point = New Point(0, -5)

        ''' <summary>
        ''' Pixels held back on the right when OnPaint computes the body's wrapping width.
        ''' </summary>
        <DefaultValue(15), Category(""), Description(""), Browsable(True)> _
        Public Property BodyWidthPadding As Integer
            Get
                Return _bodyWidthPadding
            End Get
            Set(ByVal value As Integer)
                _bodyWidthPadding = value
                Me.Invalidate()
            End Set
        End Property

        Private _bodyWidthPadding As Integer = 15

        <DefaultValue(GetType(Image), Nothing), Category(""), Description(""), Browsable(True)> _
        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(ByVal value As Image)
                _image = value
                Me.Invalidate()
            End Set
        End Property

        Private _image As Image

        ''' <summary>
        ''' For ImageAlignment None this is the image's top-left corner. For the bottom alignments,
        ''' X is the gap from the left or right edge and Y is the gap from the bottom edge.
        ''' </summary>
        <DefaultValue(GetType(Point), "14,11"), Category(""), Description(""), Browsable(True)> _
        Public Property ImageOffset As Point
            Get
                Return _imageOffset
            End Get
            Set(ByVal value As Point)
                _imageOffset = value
                Me.Invalidate()
            End Set
        End Property

        Private _imageOffset As Point = New Point(14, 11)

        ''' <summary>
        ''' Where OnPaint anchors Image. None places it by ImageOffset from the top-left, and the
        ''' other values measure from the bottom edge.
        ''' </summary>
        Public Enum ImageAlignmentFlag
            None
            BottomLeft
            BottomCenter
            BottomRight
        End Enum

        <DefaultValue(GetType(ImageAlignmentFlag), "None"), Category(""), Description(""), Browsable(True)> _
        Public Property ImageAlignment As ImageAlignmentFlag
            Get
                Return _imageAlignment
            End Get
            Set(ByVal value As ImageAlignmentFlag)
                _imageAlignment = value
                Me.Invalidate()
            End Set
        End Property

        Private _imageAlignment As ImageAlignmentFlag = ImageAlignmentFlag.None

        <DefaultValue(GetType(SystemColors), "ControlDark"), Category(""), Description(""), Browsable(True)> _
        Public Property BorderHighlight As Color
            Get
                Return _borderHighlight
            End Get
            Set(ByVal value As Color)
                _borderHighlight = value
                ' Only Single3D and DoubleSolid draw with this colour, so only they repaint.
                If _borderStyle = BorderFlags.Single3D OrElse _borderStyle = BorderFlags.DoubleSolid Then Me.Invalidate()
            End Set
        End Property

        Private _borderHighlight As Color

        <DefaultValue(GetType(SystemColors), "ControlLightLight"), Category(""), Description(""), Browsable(True)> _
        Public Property BorderLowlight As Color
            Get
                Return _borderLowlight
            End Get
            Set(ByVal value As Color)
                _borderLowlight = value
                If _borderStyle = BorderFlags.Single3D OrElse _borderStyle = BorderFlags.DoubleSolid Then Me.Invalidate()
            End Set
        End Property

        Private _borderLowlight As Color

        <DefaultValue(""), Category(""), Description("This is typically the Cancel button."), Browsable(True)> _
        Public Property Button1Text As String
            Get
                Return _button1Text
            End Get
            Set(ByVal value As String)
                _button1Text = value
                ' An empty string hides the button, so setting a text both labels the button and
                ' shows it. The whole row is then laid out again.
                Me.Button1.Visible = value.Length > 0
                Me.Button1.Text = value
                Me.UpdateButtonPositions()
            End Set
        End Property

        Private _button1Text As String

        <DefaultValue(""), Category(""), Description("This is typically the Save button."), Browsable(True)> _
        Public Property Button2Text As String
            Get
                Return _button2Text
            End Get
            Set(ByVal value As String)
                _button2Text = value
                Me.Button2.Visible = value.Length > 0
                Me.Button2.Text = value
                Me.UpdateButtonPositions()
            End Set
        End Property

        Private _button2Text As String

        <DefaultValue(""), Category(""), Description("This is typically the Help button."), Browsable(True)> _
        Public Property Button3Text As String
            Get
                Return _button3Text
            End Get
            Set(ByVal value As String)
                _button3Text = value
                Me.Button3.Visible = value.Length > 0
                Me.Button3.Text = value
                Me.UpdateButtonPositions()
            End Set
        End Property

        Private _button3Text As String

#Region "Border Override"

        ''' <summary>
        ''' BorderStyle below uses Shadows to hide Panel's own BorderStyle, so these borders are
        ''' drawn by OnPaint rather than by the base control.
        ''' </summary>
        <XmlType("Controls.GradientPanel.BorderFlags")> _
        Public Enum BorderFlags
            None
            SingleSolid
            SingleDotted
            SingleDash
            DoubleSolid
            Single3D
        End Enum

        <DefaultValue(GetType(BorderFlags), "None"), Description(""), Category(""), Browsable(True)> _
        Public Shadows Property BorderStyle As BorderFlags
            Get
                Return _borderStyle
            End Get
            Set(ByVal value As BorderFlags)
                _borderStyle = value
                Me.Invalidate()
            End Set
        End Property

        Private _borderStyle As BorderFlags = BorderFlags.None

        <DefaultValue(GetType(Color), "Black"), Category(""), Description(""), Browsable(True)> _
        Public Property BorderColor As Color
            Get
                Return _borderColor
            End Get
            Set(ByVal value As Color)
                _borderColor = value
                Me.Invalidate()
            End Set
        End Property

        Private _borderColor As Color

#End Region

#End Region


        ''' <summary>
        ''' Only works after the panel has been placed on a form. When FindForm returns nothing, the
        ''' method exits without changing anything.
        ''' </summary>
        Public Sub SetupDefaultButtons()
            Dim frm As Form = Me.FindForm
            If frm Is Nothing Then Exit Sub
            ' With no Button2, Button1 becomes the bold accept button and no cancel button is set.
            If Button2 Is Nothing AndAlso Not Button1 Is Nothing Then
                Me.Button1.Font = New Font(Button1.Font.Name, Button1.Font.Size, FontStyle.Bold)
                frm.AcceptButton = Button1
                Exit Sub
            End If
            ' Otherwise Button2 becomes the bold accept button and Button1, if present, the cancel
            ' button. Button3 is never given either role.
            If Not Button2 Is Nothing Then
                Me.Button2.Font = New Font(Button2.Font.Name, Button2.Font.Size, FontStyle.Bold)
                frm.AcceptButton = Button2
            End If
            If Not Button1 Is Nothing Then frm.CancelButton = Button1
        End Sub


        ''' <summary>
        ''' Lays the buttons out right to left along the top edge. Each Left value is derived from
        ''' the previous button's, so Button1 must be placed before Button2, and Button2 before
        ''' Button3.
        ''' </summary>
        Private Sub UpdateButtonPositions()
            ' Tab order runs Button2, Button1, Button3, which differs from their left-to-right
            ' order on screen.
            Me.Button2.TabIndex = 0
            Me.Button1.TabIndex = 1
            Me.Button3.TabIndex = 3

            Me.Button1.Parent = Me
            Me.Button2.Parent = Me
            Me.Button3.Parent = Me
            Me.Button1.Top = 7
            Me.Button2.Top = 7
            Me.Button3.Top = 7
            ' Example: a 400-pixel panel with 75-pixel buttons puts Button1 at 400-75-6 = 319,
            ' Button2 at 319-75-5 = 239 and Button3 at 239-75-5 = 159. Hidden buttons still take
            ' their slot, so the positions do not close up.
            Me.Button1.Left = Width - Button1.Width - 6
            ' The right anchor keeps each button's distance from the right edge as the panel
            ' resizes, alongside the re-layout run by the Resize handler.
            Me.Button1.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            Me.Button2.Left = Me.Button1.Left - Me.Button2.Width - 5
            Me.Button2.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            Me.Button3.Left = Me.Button2.Left - Me.Button3.Width - 5
            Me.Button3.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            Me.Button1.FlatStyle = _flatStyle
            Me.Button2.FlatStyle = _flatStyle
            Me.Button3.FlatStyle = _flatStyle
        End Sub


        Private Sub GradientPanel_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
            Me.UpdateButtonPositions()
        End Sub

        ''' <summary>
        ''' Forwards the click with the button as sender. The next two handlers do the same for
        ''' Button2 and Button3.
        ''' </summary>
        Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
            RaiseEvent Button1Clicked(sender, e)
        End Sub

        Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
            RaiseEvent Button2Clicked(sender, e)
        End Sub

        Private Sub Button3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button3.Click
            RaiseEvent Button3Clicked(sender, e)
        End Sub

        ''' <summary>
        ''' Paints in a fixed order: background, plain text, title, body, image, highlight, overlay,
        ''' borders. Each later layer covers the earlier ones, so the highlight also tints text and
        ''' image, and the overlay covers everything except the borders.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)

            'PaintEventArgs.Graphics mode tweaking
            e.Graphics.CompositingQuality = CompositingQuality.HighQuality
            e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            e.Graphics.SmoothingMode = SmoothingMode.HighQuality
            e.Graphics.TextRenderingHint = _textRenderingHint

            ' With DisplayGradient off, this block paints no background, and the Vista/MSE
            ' highlight further down is skipped as well.
            If _displayGradient Then
                'Draw background using a LinearGradientBrush
                If _panelStyle = GradientStyle.Normal Then
                    'If you're using a ColorBlend for InterpolationColors, 
                    'you need to call FillPath or FillRectangle to get a multiple-color gradient
                    gradientBackground = New Drawing2D.LinearGradientBrush(New Rectangle(-1, -1, Width + 1, Height + 1), _startColor, _endColor, _GradientDirection)
                ElseIf _panelStyle = GradientStyle.Vista Then
                    'The Windows Vista Start Menu appearance
                    blendVista = New Drawing2D.ColorBlend
                    ' Three copies of the middle colour let the two outer stops fade in and out
                    ' while the central span stays solid. The array must stay five long to match
                    ' both position arrays.
                    blendVista.Colors = New Color() {_startColor, _middleColor, _middleColor, _middleColor, _endColor}
                    blendVista.Positions = positionsVista
                    ' The end points only set direction and length, here horizontal over Width+1
                    ' pixels. The black colours are replaced once InterpolationColors is assigned.
                    gradientBackground = New Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(Width + 1, 0), Color.Black, Color.Black)
                    gradientBackground.InterpolationColors = blendVista
                ElseIf _panelStyle = GradientStyle.MSE Then
                    'The MSE Search Pane toolbar appearance
                    blendVista = New Drawing2D.ColorBlend
                    blendVista.Colors = New Color() {_startColor, _middleColor, _middleColor, _middleColor, _endColor}
                    blendVista.Positions = positionsMse
                    ' Same five-colour blend as Vista, but along the vertical axis over Height+1
                    ' pixels and with the MSE positions.
                    gradientBackground = New Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, Height + 1), Color.Black, Color.Black)
                    gradientBackground.InterpolationColors = blendVista
                End If

                ' The rotation goes into the brush's transform, not the rectangle, so the fill
                ' still covers the whole panel.
                If _gradientAngle > 0 Then gradientBackground.RotateTransform(_gradientAngle)
                ' Filling from -1 with Width+1 and Height+1 covers every pixel from column 0 to
                ' Width-1 and row 0 to Height-1.
                e.Graphics.FillRectangle(gradientBackground, -1, -1, Width + 1, Height + 1)
                ' Disposed straight away. A fresh brush is built on the next paint, because size
                ' and colours may have changed by then.
                gradientBackground.Dispose()
            End If

            'Draw the string that you're using
            If Not _text Is Nothing AndAlso _text.Length > 0 Then
                ' Drawn with TextRenderer's default flags, so the text starts at the top-left of a
                ' rectangle shifted 1 pixel right, using the panel's own Font.
                TextRenderer.DrawText(e.Graphics, _text, Me.Font, New Rectangle(1, 0, Width, Height + 2), _textColor)
                If _text3D Then
                    ' For Text3D, a white copy is drawn 2 pixels left of and 2 pixels above the
                    ' first one and on top of it, so the TextColor copy shows only as an offset
                    ' edge.
                    TextRenderer.DrawText(e.Graphics, _text, Me.Font, New Rectangle(-1, -2, Width, Height + 2), Color.White)
                End If
            End If

            If Not _title Is Nothing AndAlso _title.Length > 0 Then
                ' Drawn on a single line, without wrapping, at TitleBodyOffset in TitleFont.
                TextRenderer.DrawText(e.Graphics, _title, Me.TitleFont, _titleBodyOffset, _titleColor, TextFormatFlags.SingleLine)
            End If

            If _body.Length > 0 Then
                ' Worked with the defaults, a font 13 pixels high and a 400-pixel panel: X =
                ' 74+10+0 = 84, Y = 10+13+10-5 = 28, width = 400-0-74-15 = 311. The vertical gap
                ' uses the panel's Font, not TitleFont. WordBreak wraps within that width, and
                ' CenterBody centres each line.
                TextRenderer.DrawText(e.Graphics, _body, Me.Font, New Rectangle(_titleBodyOffset.X + 10 + _bodyOffset.X, _titleBodyOffset.Y + Me.Font.Height + 10 + _bodyOffset.Y, Width - _bodyOffset.X - _titleBodyOffset.X - BodyWidthPadding, Height), _textColor, (TextFormatFlags.WordBreak Or If(_centerBody, TextFormatFlags.HorizontalCenter, TextFormatFlags.Default)))
            End If

            If Not _image Is Nothing Then
                If _imageAlignment = ImageAlignmentFlag.None Then
                    ' In every branch the image is drawn at its natural size, with no scaling to
                    ' the panel.
                    e.Graphics.DrawImage(_image, New Rectangle(_imageOffset.X, _imageOffset.Y, _image.Width, _image.Height))
                ElseIf _imageAlignment = ImageAlignmentFlag.BottomLeft Then
                    ' BottomLeft, worked for a 32x32 image on a 60-pixel-high panel with offset
                    ' (14,11): the top-left lands at (14, 60-32-11 = 17).
                    e.Graphics.DrawImage(_image, _imageOffset.X, Height - _image.Height - _imageOffset.Y, _image.Width, _image.Height)
                ElseIf _imageAlignment = ImageAlignmentFlag.BottomCenter Then
                    ' BottomCenter centres the image horizontally and ignores ImageOffset.X.
                    ' Integer division keeps x a whole number.
                    e.Graphics.DrawImage(_image, Width \ 2 - (_image.Width \ 2), Height - _image.Height - _imageOffset.Y, _image.Width, _image.Height)
                ElseIf _imageAlignment = ImageAlignmentFlag.BottomRight Then
                    ' BottomRight mirrors BottomLeft: on a 400-pixel-wide panel the same image
                    ' lands at x = 400-32-14 = 354.
                    e.Graphics.DrawImage(_image, Width - _image.Width - _imageOffset.X, Height - _image.Height - _imageOffset.Y, _image.Width, _image.Height)
                End If
            End If

            'draw highlight for styles that have it
            If _displayGradient AndAlso (_panelStyle = GradientStyle.Vista Or _panelStyle = GradientStyle.MSE) Then
                ' The brush spans Height\2+8 pixels, but the fill below stops at
                ' Height\2-HighlightBottom, so the highlight is cut off before it fades out. For a
                ' 60-pixel panel the brush covers 38 pixels and the fill 26.
                gradientHighlight = New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, Width, Height \ 2 + 8), Color.FromArgb(HighlightAlpha, _highlightColor), Color.Transparent, LinearGradientMode.Vertical)
                e.Graphics.FillRectangle(gradientHighlight, 0, 0, Width, Height \ 2 - HighlightBottom)
                gradientHighlight.Dispose()
            End If

            'draw overlay over panel
            If _overlayAlpha > 0 Then
                ' FromArgb keeps the overlay colour's red, green and blue but replaces its alpha
                ' with OverlayAlpha.
                Using overlay As New SolidBrush(System.Drawing.Color.FromArgb(_overlayAlpha, _overlayColour))
                    e.Graphics.FillRectangle(overlay, 0, 0, Width, Height)
                End Using
            End If

            'Border around panel
            Select Case _borderStyle
                Case BorderFlags.SingleSolid
                    Using border As New Pen(_borderColor)
                        ' Width-1 and Height-1 keep the one-pixel pen inside the client area,
                        ' since DrawRectangle covers width+1 by height+1 pixels.
                        e.Graphics.DrawRectangle(border, 0, 0, Width - 1, Height - 1)
                    End Using
                Case BorderFlags.DoubleSolid
                    Using highlight As New Pen(_borderHighlight), lowlight As New Pen(_borderLowlight)
                        ' An outer ring in the highlight colour, then an inner ring one pixel in
                        ' with the lowlight colour, together forming a two-pixel frame.
                        e.Graphics.DrawRectangle(highlight, 0, 0, Width - 1, Height - 1)
                        e.Graphics.DrawRectangle(lowlight, 1, 1, Width - 3, Height - 3)
                    End Using
                Case BorderFlags.SingleDash
                    ' ControlPaint.DrawBorder draws inside the bounds it is given, so the full
                    ' Width and Height are passed without the -1 used by DrawRectangle.
                    ControlPaint.DrawBorder(e.Graphics, New Rectangle(0, 0, Width, Height), _borderColor, ButtonBorderStyle.Dashed)
                Case BorderFlags.SingleDotted
                    ControlPaint.DrawBorder(e.Graphics, New Rectangle(0, 0, Width, Height), _borderColor, ButtonBorderStyle.Dotted)
                Case BorderFlags.Single3D
                    Using highlight As New Pen(_borderHighlight), lowlight As New Pen(_borderLowlight)
                        ' Top and left edges use the highlight pen, right and bottom the lowlight
                        ' pen. The vertical lines stop at Height-2, so they meet the bottom line
                        ' at Height-1 without overlapping it.
                        e.Graphics.DrawLine(highlight, 0, 0, Width - 1, 0)
                        e.Graphics.DrawLine(lowlight, Width - 1, 0, Width - 1, Height - 2)
                        e.Graphics.DrawLine(lowlight, 0, Height - 1, Width - 1, Height - 1)
                        e.Graphics.DrawLine(highlight, 0, 0, 0, Height - 2)
                    End Using
            End Select

            'BorderStyle Offset since 3D borders add thickness
            Dim borderOffset As Integer = 2
            ' Two-pixel styles such as Etched keep borderOffset at 2. The listed single-width
            ' styles use 1, so the bottom line moves up only by its own thickness.
            If _bordersStyle = Border3DStyle.RaisedOuter OrElse _bordersStyle = Border3DStyle.SunkenOuter OrElse _bordersStyle = Border3DStyle.SunkenInner OrElse _bordersStyle = Border3DStyle.RaisedInner OrElse _bordersStyle = Border3DStyle.Flat Then borderOffset = 1
            'BordersFlag enable or disable drawing the border on a per-side basis
            If (_borders And BordersFlag.Top) = BordersFlag.Top Then ControlPaint.DrawBorder3D(e.Graphics, -4, 0, Width + 24, 0, _bordersStyle)
            ' The bottom frame starts borderOffset pixels above the bottom edge and runs from x=-4
            ' to well past the right edge and bottom, so only its top edge falls inside the panel.
            If (_borders And BordersFlag.Bottom) = BordersFlag.Bottom Then ControlPaint.DrawBorder3D(e.Graphics, -4, Height - borderOffset, Width + 24, 16, _bordersStyle)
            ' Side lines start at y=-1 and run Height+4 tall, past both the top and bottom edges.
            ' The right one starts at x=Width-1, the panel's last column.
            If (_borders And BordersFlag.Left) = BordersFlag.Left Then ControlPaint.DrawBorder3D(e.Graphics, 0, -1, 0, Height + 4, _bordersStyle)
            If (_borders And BordersFlag.Right) = BordersFlag.Right Then ControlPaint.DrawBorder3D(e.Graphics, Width - 1, -1, Width - 1, Height + 4, _bordersStyle)

        End Sub

    End Class

End Namespace

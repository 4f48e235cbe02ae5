Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Threading


<ToolboxBitmap(GetType(ProgressBar)), _
  DefaultProperty("PanelDetails")> _
Public Class SplitProgressBar

    Private _myBarTop As BarClass = New BarClass
    Private _BarTopColor As Color = Color.FromArgb(77, 138, 249)  'same colour as Ant progress bar
    Private _myBarBottom As BarClass = New BarClass
    Private _BarBottomColor As Color = Color.FromArgb(57, 149, 25)
    Private _myText As TextClass = New TextClass
    Private _BarBackColor As Color = Color.White
    Private _BorderColor As Color = Color.Black
    Private _GradientBars As Boolean = False
    Private _SyncTopAndBottom As Boolean = True
    Private _TextBackColor As Color = SystemColors.Control
    Private _TextColor As Color = Color.Black

    Public Property TextColor() As Color
        Get
            Return _TextColor
        End Get
        Set(ByVal Value As Color)
            _TextColor = Value
            invokeUpdate()
        End Set
    End Property

    Public Property BarTopColor() As Color
        Get
            Return _BarTopColor
        End Get
        Set(ByVal Value As Color)
            _BarTopColor = Value
            invokeUpdate()
        End Set
    End Property

    Public Property BarBottomColor() As Color
        Get
            Return _BarBottomColor
        End Get
        Set(ByVal Value As Color)
            _BarBottomColor = Value
            invokeUpdate()
        End Set
    End Property

    Public Property BarBackColor() As Color
        Get
            Return _BarBackColor
        End Get
        Set(ByVal Value As Color)
            _BarBackColor = Value
            invokeUpdate()
        End Set
    End Property

    Public Property TextBackColor() As Color
        Get
            Return _TextBackColor
        End Get
        Set(ByVal Value As Color)
            _TextBackColor = Value
            invokeUpdate()
        End Set
    End Property

    Public Property BorderColor() As Color
        Get
            Return _BorderColor
        End Get
        Set(ByVal Value As Color)
            _BorderColor = Value
            invokeUpdate()
        End Set
    End Property

    Public Property SyncTopAndBottom() As Boolean
        Get
            Return _SyncTopAndBottom
        End Get
        Set(ByVal Value As Boolean)
            _SyncTopAndBottom = Value
            invokeUpdate()
        End Set
    End Property

    Public Property GradientBars() As Boolean
        Get
            Return _GradientBars
        End Get
        Set(ByVal Value As Boolean)
            _GradientBars = Value
            invokeUpdate()
        End Set
    End Property

    <Category("Bars"), DefaultValue(GetType(BarClass), "0,0,0,0"), RefreshProperties(RefreshProperties.All), TypeConverter(GetType(BarClass)), _
      Description("Top Bar")> _
    Public Property BarTop() As BarClass
        Get
            Return _myBarTop
        End Get
        Set(ByVal Value As BarClass)
            ' RefreshBar moves from the instance being replaced to the new one.
            RemoveHandler _myBarTop.BarClassChanged, AddressOf RefreshBar
            _myBarTop = Value
            AddHandler _myBarTop.BarClassChanged, AddressOf RefreshBar
            invokeUpdate()

        End Set
    End Property

    <Category("Bars"), DefaultValue(GetType(BarClass), "0,0,0,0"), RefreshProperties(RefreshProperties.All), TypeConverter(GetType(BarClass)), _
      Description("Bottom Bar")> _
    Public Property BarBottom() As BarClass
        Get
            Return _myBarBottom
        End Get
        Set(ByVal Value As BarClass)
            ' RefreshBar moves from the instance being replaced to the new one.
            RemoveHandler _myBarBottom.BarClassChanged, AddressOf RefreshBar
            _myBarBottom = Value
            AddHandler _myBarBottom.BarClassChanged, AddressOf RefreshBar
            invokeUpdate()

        End Set
    End Property


    <RefreshProperties(RefreshProperties.All), TypeConverter(GetType(TextClass)), Category("Panel"), DefaultValue(GetType(TextClass), ",True,100,Left"), _
      Description("Text Panel"), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Property PanelDetails() As TextClass
        Get
            Return _myText
        End Get
        Set(ByVal Value As TextClass)
            ' RefreshBar moves from the instance being replaced to the new one.
            RemoveHandler _myText.TextClassChanged, AddressOf RefreshBar
            _myText = Value
            AddHandler _myText.TextClassChanged, AddressOf RefreshBar
            invokeUpdate()
        End Set
    End Property


#Region "Hidden base properties"

    ''' <summary>
    ''' These are hidden from the property grid but still pass through to the base control.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property AutoSize() As Boolean
        Get
            Return MyBase.AutoSize
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AutoSize = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Overrides Property AllowDrop() As Boolean
        Get
            Return MyBase.AllowDrop
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AllowDrop = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Overrides Property AutoScroll() As Boolean
        Get
            Return MyBase.AutoScroll
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AutoScroll = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Overrides Property BackgroundImage() As Image
        Get
            Return MyBase.BackgroundImage
        End Get
        Set(ByVal Value As Image)
            MyBase.BackgroundImage = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Overrides Property BackgroundImageLayout() As ImageLayout
        Get
            Return MyBase.BackgroundImageLayout
        End Get
        Set(ByVal Value As ImageLayout)
            MyBase.BackgroundImageLayout = Value
        End Set
    End Property


#End Region

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        AddHandler _myBarTop.BarClassChanged, AddressOf RefreshBar
        AddHandler _myBarBottom.BarClassChanged, AddressOf RefreshBar
        AddHandler _myText.TextClassChanged, AddressOf RefreshBar
        _myText.TextLabel = "Panel Label"
    End Sub

    Private Sub RefreshBar()
        invokeUpdate()
    End Sub

    Public Sub PerformTopStep()
        ' The value is capped at BarMax, so repeated steps stop at a full bar.
        _myBarTop.BarValue = _myBarTop.BarValue + _myBarTop.BarStep
        If _myBarTop.BarValue > _myBarTop.BarMax Then
            _myBarTop.BarValue = _myBarTop.BarMax()
        End If
        invokeUpdate()

    End Sub

    Public Sub PerformBottomStep()
        _myBarBottom.BarValue = _myBarBottom.BarValue + _myBarBottom.BarStep
        If _myBarBottom.BarValue > _myBarBottom.BarMax Then
            _myBarBottom.BarValue = _myBarBottom.BarMax()
        End If
        invokeUpdate()

    End Sub

    ''' <summary>
    ''' One shared delegate is reused for every cross-thread repaint request.
    ''' </summary>
    Dim myUpdateDeleg As New MethodInvoker(AddressOf RefreshControl)
    Dim updateQueued As Integer

    Private Sub invokeUpdate()
        Try
            If Not Me.IsDisposed Then
                If Me.InvokeRequired Then
                    ' The plain read skips the interlocked call when an update is already
                    ' queued. Exchange then lets only one caller see 0 and post BeginInvoke,
                    ' so a burst of updates from worker threads queues at most one repaint
                    ' until RefreshControl clears the flag.
                    If updateQueued = 0 AndAlso 0 = Interlocked.Exchange(updateQueued, 1) Then
                        Me.BeginInvoke(myUpdateDeleg)
                    End If
                Else
                    RefreshControl()
                End If
            End If
        Catch ex As ObjectDisposedException
            Return
        End Try

    End Sub

    Private Sub RefreshControl()
        ' Refresh invalidates and repaints at once, so callers on the UI thread see the new
        ' state immediately. Clearing the flag first lets the next burst queue its repaint.
        Interlocked.Exchange(updateQueued, 0)
        Me.Refresh()
    End Sub

    Private Function GetTextWidth() As Integer
        Dim panelWidth As Integer = 0
        Dim chars As Integer
        Dim lines As Integer

        ' Autosize measures the label in the control's font even when the label is empty.
        ' Paint ignores the result in that case.
        If _myText.TextPanelAutoSize Then                               'if it auto-size just derive the size from the basic font size
            Dim sf As New SizeF(0, 1000)
            Dim fmt As New StringFormat()
            Dim G As Graphics = Me.CreateGraphics()                     ' Get graphics object

            Dim tsize As SizeF = G.MeasureString(_myText.TextLabel, Me.Font, sf, fmt, chars, lines)
            ' Adding 1 keeps the rounded width from clipping the last character.
            panelWidth = CInt(tsize.Width) + 1
            fmt.Dispose()               ' garbage collection
            G.Dispose()
            G = Nothing
        Else
            If _myText.TextLabel <> "" Then             'The panel label is not blank and the user has selected the size
                panelWidth = _myText.TextPanelWidth
            Else                                        'The panel text is blank
                panelWidth = 0
            End If
        End If
        Return panelWidth
    End Function

    Private Sub SplitProgressBar_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load

        ' Double buffering with all painting in WM_PAINT avoids flicker, since every property
        ' change and step triggers a full repaint.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                 ControlStyles.UserPaint Or _
                 ControlStyles.DoubleBuffer, True)
    End Sub

    ''' <summary>
    ''' Each channel is raised by 100 and capped at 255, and alpha is dropped, so the result is
    ''' opaque. For example, (77,138,249) becomes (177,238,255).
    ''' </summary>
    Private Function MakeLightColor(ByVal DarkColor As Color) As Color
        Dim r As Integer = DarkColor.R
        Dim g As Integer = DarkColor.G
        Dim b As Integer = DarkColor.B
        r += 100                    ' brighten the primary colours for the top of the bar gradiant
        If r > 255 Then
            r = 255
        End If
        g = g + 100
        If g > 255 Then
            g = 255
        End If
        b = b + 100
        If b > 255 Then
            b = 255
        End If

        Return Color.FromArgb(r, g, b)
    End Function

    Private Sub SplitProgressBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' this is the main drawing section
        Dim rect As Rectangle
        Dim rect2 As Rectangle      'eventually used to draw the little blocks
        Dim borderPen As Pen = New Pen(_BorderColor)

        '------------------------------------------------------------------------------
        ' Target each drawing process
        '     1: The text panel
        '     2: The background of the bar
        '     3: The border
        '     4: The Top bar
        '     5: The Bottom bar (if synced then never actually draws this as it draws directly onto the topbar

        '  step 1: The text panel if requested
        Dim ox As Integer = 0      ' Offset of the drawing area
        Dim oy As Integer = 0
        Dim sizeY As Integer = Me.Height   ' Size of drawing area
        Dim sizeX As Integer = Me.Width
        Dim subsectionHalfY As Integer      'half the size of the yplane exlcuding the borders and gaps
        Dim barSteps As Integer                 'used to calculate the number of little lines that should be drawn
        Dim Padding As Integer = 0            'used to indicate number of pixels  between the left padding and the border, between the bottom padding area and the border and from the text and the border
        Dim textWidth As Integer = GetTextWidth()  'get text width... Will either be 0 if the panel is blank or its autosized, or it will be whatever the user has asked for
        Dim bgRectangle As RectangleF       'Rectangle that will be filled with the background colour before writing the text

        ' 1A: If there is a text panel, draw it
        If _myText.TextLabel <> "" Then
            If _myText.TextPanelAutoSize Then
                textWidth = GetTextWidth()                          ' Auto Size new width
                _myText.TextPanelWidth = textWidth
            Else
                textWidth = _myText.TextPanelWidth                  ' Static text width
            End If

            'Get TextRectangle for drawing the text into
            Dim sf As New StringFormat()
            bgRectangle.X = 1
            bgRectangle.Y = 1
            bgRectangle.Width = textWidth
            bgRectangle.Height = Me.Height - 2
            sf.Trimming = System.Drawing.StringTrimming.EllipsisCharacter
            sf.Alignment = _myText.TextPanelAlignment
            sf.LineAlignment = StringAlignment.Center
            sf.FormatFlags = StringFormatFlags.NoWrap

            'Fill in the background behind the text
            Dim bText As SolidBrush = New SolidBrush(_TextBackColor)
            e.Graphics.FillRectangle(bText, bgRectangle)
            bText.Dispose()
            bText = Nothing

            'Complete or start (depending on your point of view) drawing the border on this
            textWidth = textWidth + 2
            e.Graphics.DrawLine(borderPen, ox + textWidth - 1, oy, ox + textWidth - 1, oy + sizeY - 1)

            'Draw the text
            Dim tText As SolidBrush = New SolidBrush(_TextColor)
            e.Graphics.DrawString(_myText.TextLabel, Me.Font, tText, bgRectangle, sf)

            sf.Dispose()
            sf = Nothing
            tText.Dispose()
            tText = Nothing
        Else
            textWidth = 0        'this ensures the rest of the presentation draws no matter what the user has asked. Else if a text width is entered without a text label then nothing else will draw
        End If

        '  step 2: Draw the background rectangle

        rect.X = textWidth
        rect.Y = 0
        rect.Height = Me.Height
        rect.Width = Me.Width
        Dim b As SolidBrush = New SolidBrush(_BarBackColor)
        e.Graphics.FillRectangle(b, rect)

        b.Dispose()
        b = Nothing
        '  step 3: Draw the borders

        e.Graphics.DrawLine(borderPen, ox, oy, ox + sizeX - 1, oy)                         'draw the line across the top of the drawing area
        e.Graphics.DrawLine(borderPen, ox + sizeX - 1, oy, ox + sizeX - 1, oy + sizeY - 1) 'draw the line down the right side of the drawing area
        e.Graphics.DrawLine(borderPen, ox, oy, ox, oy + sizeY - 1)                         'draw the line down the left side of the drawing area
        e.Graphics.DrawLine(borderPen, ox, oy + sizeY - 1, ox + sizeX - 1, oy + sizeY - 1) 'draw the line across the bottom of the drawing area
        borderPen.Dispose()

        '  step 4: draw the bars

        'Step 4A. Get some of the preliminaries out of the way
        ' Step 4A-i. Create the space for the gradiant bars if necessary, and Calculate the values for the variables
        ' top barwill be (0,0) to (textwidth Height-1),
        ' bottom bar will be (textwidth, Height + 1) to (textwidth + height - 1)
        'padded top bar will be top bar (textwidth + 0padding, 0+Padding Width-1 - padding)  
        'padded bottom bar will be (textwidth + 0padding, Height + 2*Padding to (textwidth + Padding + Width - 1 , Height - 2*Padding) - So divide by two.
        '       Sub-step 4A-iii: What should the block width be? End up with one block for every Width of the bar/2 - say 5 in the increment
        '       
        subsectionHalfY = sizeY - 4                      'gives space for 1 pixel gap each side between the borders
        Padding = 1
        subsectionHalfY = subsectionHalfY - Padding
        ' Under 7 pixels of height the bars are skipped. The text panel, background and
        ' borders are already drawn by this point.
        If subsectionHalfY < 2 Then Exit Sub                      'no room for two bars
        If subsectionHalfY Mod 2 <> 0 Then
            'if it does not split evenly then
            Padding = 2
            subsectionHalfY = subsectionHalfY - 1
        End If
        If _SyncTopAndBottom Then
            ' When synced, the single bar uses the whole inner height, rows 2 to Height-3,
            ' ignoring the split and Padding.
            subsectionHalfY = sizeY - 4
        Else
            ' The value is always even here, so the division is exact and the
            ' Double-to-Integer conversion loses nothing.
            subsectionHalfY = subsectionHalfY / 2
            If Padding = 2 Then
                ' The odd pixel goes to the top bar, and the bottom bar takes it back before
                ' drawing.
                subsectionHalfY = subsectionHalfY + 1
            End If
        End If
        Dim bgradiant As Boolean = _GradientBars
        ' Gradients are turned off for bars under 6 pixels high and drawn in solid colour
        ' instead.
        If subsectionHalfY < 6 Then
            bgradiant = False
        End If

        Dim tblockCount As Integer      'number of mini blocks we have to draw
        Dim useableWidth As Integer     'the width of the bar area that can actually be painted

        useableWidth = Me.Width - textWidth - 4
        ' Each block takes 10 pixels, 8 filled plus a 2-pixel gap. For example, Width 200 with
        ' no text gives a usable width of 196 and 19 blocks.
        tblockCount = Math.Floor(useableWidth / 10)        'determine number of blocks to put in gap

        Dim tx As Integer                             'the x size of a bar (1 bar equals 10 lines)
        Dim Nx As Integer                         'number of whole bars

        'Bar One - Draw the Top Bar first
        If _myBarTop.BarMax - _myBarTop.BarMin > 0 Then     'check barMax>0

            Dim w As Double
            ' The completed fraction of the range from BarMin to BarMax.
            w = (_myBarTop.BarValue - _myBarTop.BarMin) / (_myBarTop.BarMax - _myBarTop.BarMin)

            ' Both products round to the nearest integer when stored. For example, w 0.43 with
            ' useableWidth 196 gives tx 84, and tblockCount 19 gives Nx 8. Then 80 < 84, so a
            ' partial block is drawn, with fx = 84-80-2 = 2.
            tx = w * useableWidth                   'total width including partial bars sizeX-beginx-4
            Nx = w * tblockCount                'division of whole bars across space of progress bar (0-n)
            Dim partialBar As Boolean = False       'a remainder that can not be exactly drawn

            If Nx * 10 < tx Then                  'is there remaining width to draw
                partialBar = True
            End If

            'draw little blocks until full until we reach value
            Dim beginX, beginY As Integer           'the drawing starting points for the little blocks
            ' With a label, textWidth already includes the divider and its gap, so the bar
            ' starts one pixel further left than in the no-label case.
            If _myText.TextLabel = "" Then          'if there is no text then this puts a one pixel gap between the borders and the bar on the left hand side
                beginX = 3 + textWidth
            Else
                beginX = 2 + textWidth
            End If
            beginY = 2
            Dim stripeBrush As New SolidBrush(_BarTopColor)
            ' The gradient goes from the bar colour at row 0 to the lightened colour at
            ' subsectionHalfY+1, so the lightest part sits at the bar's lower edge.
            Dim lbg As New LinearGradientBrush(New Point(0, 0), New Point(0, subsectionHalfY + 1), _BarTopColor, MakeLightColor(_BarTopColor))
            For looping As Integer = 1 To Nx
                rect2 = New Rectangle(beginX, beginY, 8, subsectionHalfY)
                If bgradiant Then
                    e.Graphics.FillRectangle(lbg, rect2)
                Else
                    e.Graphics.FillRectangle(stripeBrush, rect2)
                End If
                beginX = beginX + 10
            Next

            If partialBar Then        ' //draw partial bar 2,3

                barSteps = Nx * 10  ' current number of drawed bars
                ' The -2 mirrors the 2-pixel gap after each whole 8-pixel block.
                Dim fx As Integer = tx - barSteps - 2  'calculate the partial bar length (in pixels)

                If fx > 0 Then       ' //draw partial bar

                    ' calculate position
                    Dim rect3 As Rectangle = New Rectangle(beginX, beginY, fx, subsectionHalfY)
                    If bgradiant Then
                        e.Graphics.FillRectangle(lbg, rect3)
                    Else
                        e.Graphics.FillRectangle(stripeBrush, rect3)
                    End If
                End If
            End If
            stripeBrush.Dispose()
            lbg.Dispose()

            '---------only draw the lower sub-bar if the upper bar is not synced with the lower bar
            '
        End If

        ' When synced, only the top bar is drawn and the bottom bar's values have no visible
        ' effect.
        If _SyncTopAndBottom Then
            Exit Sub
        End If

        If _myBarBottom.BarMax - _myBarBottom.BarMin > 0 Then     'check barMax>0

            'Bar Two - Draw the Bottom Bar
            Dim sb As New SolidBrush(_BarBottomColor)   'setup the bottom bar's brush
            Dim w As Double
            w = (_myBarBottom.BarValue - _myBarBottom.BarMin) / (_myBarBottom.BarMax - _myBarBottom.BarMin)   ' the percentage of completion

            tx = w * useableWidth                   'total width including partial bars sizeX-beginx-4
            Nx = w * tblockCount                'division of whole bars across space of progress bar (0-n)
            Dim partialBar As Boolean = False       'a remainder that can not be exactly drawn

            If Nx * 10 < tx Then                  'is there remaining width to draw
                partialBar = True
            End If

            'draw little blocks until full until we reach value
            Dim beginX, beginY As Integer           'the drawing starting points for the little blocks
            If _myText.TextLabel = "" Then          'if there is no text then this puts a one pixel gap between the borders and the bar on the left hand side
                beginX = 3 + textWidth
            Else
                beginX = 2 + textWidth
            End If
            ' The top bar starts at row 2 with height subsectionHalfY, so adding 3 leaves a
            ' one-pixel gap between the bars.
            beginY = subsectionHalfY + 3
            ' Padding 2 means the top bar took the extra pixel, so the bottom bar is one row
            ' shorter to keep the gap above the bottom border.
            If Padding = 2 Then
                subsectionHalfY = subsectionHalfY - 1
            End If
            ' The gradient runs light at the top edge to the bar colour at the bottom. The top
            ' bar's gradient is the reverse, so the lighter edges meet at the split. The
            ' points are absolute, so the band lines up with this bar's rows.
            Dim lbg As New LinearGradientBrush(New Point(0, beginY + subsectionHalfY), New Point(0, beginY - 1), _BarBottomColor, MakeLightColor(_BarBottomColor))
            For looping As Integer = 1 To Nx
                rect2 = New Rectangle(beginX, beginY, 8, subsectionHalfY)
                If bgradiant Then
                    e.Graphics.FillRectangle(lbg, rect2)
                Else
                    e.Graphics.FillRectangle(sb, rect2)
                End If
                beginX = beginX + 10
            Next

            If partialBar Then        ' //draw partial bar 2,3

                barSteps = Nx * 10  ' current number of drawed bars
                Dim fx As Integer = tx - barSteps - 2  'calculate the partial bar length (in pixels)

                If fx > 0 Then       ' //draw partial bar

                    ' calculate position
                    Dim rect3 As Rectangle = New Rectangle(beginX, beginY, fx, subsectionHalfY)
                    If bgradiant Then
                        e.Graphics.FillRectangle(lbg, rect3)
                    Else
                        e.Graphics.FillRectangle(sb, rect3)
                    End If
                End If
            End If
            sb.Dispose()
            lbg.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' The layout depends on Width and Height, so every resize needs a full redraw.
    ''' </summary>
    Private Sub SplitProgressBar_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        invokeUpdate()
    End Sub

End Class

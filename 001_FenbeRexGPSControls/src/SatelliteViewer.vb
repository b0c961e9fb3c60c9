' Renders GPS satellites on a polar sky chart inside a Windows Forms user control, with the
' horizon as the outer ellipse, a 45-degree ring, compass spokes and labels, a bearing arrow, fix
' lines and rating-coloured satellite icons. A Receiver assigned through the Receiver property
' supplies the satellites. Its position events recompute one cached offset through
' CalculateSatellite, and its other events only invalidate. A size change updates CenterX and
' CenterY, whose setters recompute every offset, and a rotation or bearing change does the same.
' OnPaint draws only from those cached offsets and from pens, brushes and fonts that the property
' setters rebuild.
Imports System.ComponentModel
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.ComponentModel.Design
Imports FenbeRex.GPS
Imports Xheo.Licensing

<Designer(GetType(SatelliteViewerDesigner)), _
System.Drawing.ToolboxBitmap(GetType(SatelliteViewer), "ToolBoxBitmap.bmp"), _
LicenseProvider(GetType(ExtendedLicenseProvider))> _
Partial Public Class SatelliteViewer
    Inherits UserControl
#Region " Class Members "

    ''' <summary>
    ''' Declared WithEvents, so every Handles oReceiver clause below follows the current Receiver.
    ''' While it is Nothing, only the compass is painted.
    ''' </summary>
    Private WithEvents oReceiver As Receiver

#Region " Internal Fields "

#Region " Global Buffers "

    ''' <summary>
    ''' Cached chart offsets, indexed by Satellite.Index, so every Index must lie between 0 and
    ''' 15. SatelliteX and SatelliteY hold pixel offsets from the centre, filled by
    ''' CalculateSatellite and read by OnPaint. The azimuth and elevation arrays are never read
    ''' here.
    ''' </summary>
    Private SatelliteAzimuth(15), SatelliteElevation(15) As Double
    Private SatelliteX(15), SatelliteY(15) As Single
    ''' <summary>
    ''' These fields lay out the 45-degree elevation ring: the quarter values are its top-left
    ''' corner and the half values its size. CInt rounds halves to even, so Width 301 gives
    ''' QuarterWidth 75 and HalfWidth 150 (149.5 rounds to the even 150). SatelliteViewer_Resize
    ''' overwrites all four from the constructor onward.
    ''' </summary>
    Private QuarterWidth As Integer = CInt(Me.Width / 4)
    Private QuarterHeight As Integer = CInt(Me.Height / 4)
    Private HalfWidth As Integer = CInt(Me.Width / 2 - 1)
    Private HalfHeight As Integer = CInt(Me.Height / 2 - 1)

#End Region

    ''' <summary>
    ''' This is the centre point and also the horizon radius on each axis. CalculateSatellite scales
    ''' each degree of zenith distance by CenterX/90 and CenterY/90, so a wide control stretches the
    ''' chart into an ellipse.
    ''' </summary>
    Private pCenterX As Single = CSng(Me.Width / 2), pCenterY As Single = CSng(Me.Height / 2)

#Region " Colors "

    ''' <summary>
    ''' Painting reads only the pens and brushes, never the colour fields. Each colour setter
    ''' therefore builds a fresh pen or brush, and a fix line pen is always 5 pixels wide.
    ''' </summary>
    Private oFixLineColor As Color = Color.FromArgb(200, 0, 255, 0)
    Private oFixLinePen As Pen = New Pen(oFixLineColor, 5)

    ''' <summary>
    ''' The compass label brush and the PRC number brush start the same. The ForeColor setter
    ''' rebuilds both together, while CompassColor and PRCColor each rebuild one.
    ''' </summary>
    Private oCompassColor As Color = Color.FromArgb(200, 0, 0, 0)
    Private oCompassBrush As SolidBrush = New SolidBrush(oCompassColor)
    Private oPRCColor As Color = Color.FromArgb(200, 0, 0, 0)
    Private oPRCBrush As SolidBrush = New SolidBrush(oPRCColor)

    ''' <summary>
    ''' The bearing arrow uses an alpha of 64 out of 255, so the 3-pixel arrow is drawn at roughly a
    ''' quarter opacity.
    ''' </summary>
    Private oBearingArrowColor As Color = Color.FromArgb(64, 0, 0, 64)
    Private oBearingArrowPen As Pen = New Pen(oBearingArrowColor, 3)

    Private oBearingLineColor As Color = Color.FromArgb(200, 128, 0, 0)
    Private oBearingLinePen As Pen = New Pen(oBearingLineColor, 1)

    Private oCompassOutlineColor As Color = Color.FromArgb(128, 0, 0, 0)
    Private oCompassOutlinePen As Pen = New Pen(oCompassOutlineColor)

    ''' <summary>
    ''' Each signal rating has a fill brush for the icon body and panels and a 1-pixel outline pen.
    ''' OnPaint selects the pair by SignalToNoiseRatio.Rating.
    ''' </summary>
    Private oNoSignalFillColor As Color = Color.FromArgb(200, 128, 128, 128)
    Private oNoSignalOutlineColor As Color = Color.FromArgb(200, 0, 0, 0)
    Private oNoSignalOutlinePen As Pen = New Pen(oNoSignalOutlineColor, 1)
    Private oNoSignalBrush As SolidBrush = New SolidBrush(oNoSignalFillColor)

    Private oPoorSignalFillColor As Color = Color.FromArgb(200, 255, 0, 0)
    Private oPoorSignalOutlineColor As Color = Color.FromArgb(200, 0, 0, 0)
    Private oPoorSignalOutlinePen As Pen = New Pen(oPoorSignalOutlineColor, 1)
    Private oPoorSignalBrush As SolidBrush = New SolidBrush(oPoorSignalFillColor)

    Private oModerateSignalFillColor As Color = Color.FromArgb(200, 255, 255, 0)
    Private oModerateSignalOutlineColor As Color = Color.FromArgb(200, 0, 0, 0)
    Private oModerateSignalOutlinePen As Pen = New Pen(oModerateSignalOutlineColor, 1)
    Private oModerateSignalBrush As SolidBrush = New SolidBrush(oModerateSignalFillColor)

    Private oGoodSignalFillColor As Color = Color.FromArgb(200, 0, 255, 0)
    Private oGoodSignalOutlineColor As Color = Color.FromArgb(200, 0, 0, 0)
    Private oGoodSignalOutlinePen As Pen = New Pen(oGoodSignalOutlineColor, 1)
    Private oGoodSignalBrush As SolidBrush = New SolidBrush(oGoodSignalFillColor)

#End Region

    ''' <summary>
    ''' Both fonts capture the control's Font object at construction. Changing Font later raises
    ''' FontChanged and repaints, but these fields keep the captured object until CompassFont or
    ''' PRCFont is set.
    ''' </summary>
    Private oCompassFont As Font = Font, oPRCFont As Font = Font
    Private bIsCompassVisible As Boolean = True
    Private bIsSatellitePRCVisible As Boolean = True
    ''' <summary>
    ''' The default keeps north at the top of the chart and turns only the arrow.
    ''' </summary>
    Private lRotationMode As RotationMode = RotationMode.RotateBearingArrow

    ''' <summary>
    ''' Bearing and destination are in degrees. The bearing turns the whole chart in
    ''' RotateControlToBearing and turns the arrow in RotateBearingArrow. The destination is used
    ''' only for the arrow in RotateControlToBearing.
    ''' </summary>
    Private oBearing As Double
    Dim oDestinationBearing As Double

#End Region

#End Region

#Region " Constructors "

    'note: the receiver pointer is set by the component designer after 
    'the control is initialized
    Public Sub New()
        ' The licence check comes before InitializeComponent: LicenseManager.Validate throws
        ' LicenseException when no valid licence is granted, so the control is never laid out
        ' without one.
        MyBase.New()

        'ensures license has been validated before proceeding
        pLicense = LicenseManager.Validate(GetType(SatelliteViewer), Me)

        'This call is required by the Windows.Forms Form Designer.
        InitializeComponent()

        SatelliteViewer_Resize(Nothing, Nothing)
        ' UserPaint and AllPaintingInWmPaint keep all drawing, background included, in OnPaint.
        ' DoubleBuffer composes the frame off-screen, and ResizeRedraw invalidates the whole
        ' control on every size change.
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Holds the licence that the constructor obtains from LicenseManager.Validate.
    ''' </summary>
    Private pLicense As License = Nothing

    ''' <summary>
    ''' Returns/sets the font used to display compass directions.
    ''' </summary>
    <DefaultValue(GetType(Font), "Microsoft Sans Serif, 8.25pt"), _
    Category("Appearance"), _
    Description("Returns/sets the font used to display compass directions.")> _
    Public Property CompassFont() As Font
        Get
            Return Me.oCompassFont
        End Get
        Set(ByVal Value As Font)
            ' An equal font returns early, so no repaint is queued. Fonts play no part in
            ' satellite offsets, so after storing the value only a repaint is needed.
            If Me.oCompassFont.Equals(Value) Then
                Exit Property
            End If
            Me.oCompassFont = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the center X coordinate of the SatelliteViewer.
    ''' </summary>
    Friend Property CenterX() As Single
        Get
            Return Me.pCenterX
        End Get
        Set(ByVal Value As Single)
            ' A changed centre also changes the horizontal radius, so every cached offset is
            ' rescaled. An unchanged value returns at once, which is why the Receiver setter
            ' recalculates separately. Exceptions raised while recalculating are caught and
            ' dropped, and pCenterX keeps the new value.
            If Me.pCenterX = Value Then
                Exit Property
            End If
            Try
                Me.pCenterX = Value
                If Me.oReceiver Is Nothing Then
                    Exit Property
                End If
                For Each s As Satellite In Me.oReceiver.Satellites
                    Me.CalculateSatellite(s)
                Next
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the center Y coordinate of the SatelliteViewer.
    ''' </summary>
    Friend Property CenterY() As Single
        Get
            Return Me.pCenterY
        End Get
        Set(ByVal Value As Single)
            ' SatelliteViewer_Resize sets CenterX first. When both sides change, satellites are
            ' computed once with the new X and old Y radius, then again here with both new.
            If Me.pCenterY = Value Then
                Exit Property
            End If
            Try
                Me.pCenterY = Value
                If Me.oReceiver Is Nothing Then
                    Exit Property
                End If
                For Each s As Satellite In Me.oReceiver.Satellites
                    Me.CalculateSatellite(s)
                Next
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the property grid only. Text is drawn with oCompassFont and oPRCFont, so a Font
    ''' change repaints through FontChanged without changing the label fonts.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As Font)
            MyBase.Font = Value
        End Set
    End Property

    <Category("Behavior"), _
    DefaultValue(RotationMode.RotateBearingArrow), _
    Description("Returns/sets whether the bearing arrow rotates to the current " & _
    "bearing, or if the entire control rotates so that the current bearing " & _
    "is straight up.")> _
    Public Property RotationMode() As RotationMode
        Get
            Return Me.lRotationMode
        End Get
        Set(ByVal Value As RotationMode)
            If Me.lRotationMode = Value Then
                Exit Property
            End If
            Me.lRotationMode = Value
            ' The cached satellite offsets hold the rotation of the mode, so they are recomputed.
            If Not Me.oReceiver Is Nothing Then
                For Each s As Satellite In Me.oReceiver.Satellites
                    Me.CalculateSatellite(s)
                Next
            End If
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the font used to draw satellite Pseudo-Random Codes (PRC).
    ''' </summary>
    <DefaultValue(GetType(Font), "Microsoft Sans Serif, 8.25pt"), _
    Category("Appearance"), _
    Description("Returns/sets the font used to display the numeric Pseudo-Random " & _
    "Code (PRC) of each satellite.")> _
    Public Property PRCFont() As Font
        Get
            Return Me.oPRCFont
        End Get
        Set(ByVal Value As Font)
            If Me.oPRCFont.Equals(Value) Then
                Exit Property
            End If
            Me.oPRCFont = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the current direction of travel.  This can also be used to 
    ''' manually rotate the control.
    ''' </summary>
    <DefaultValue(GetType(Double), "0"), _
    Category("Appearance"), _
    Description("Returns/sets the current direction of travel.  This can also " & _
    "be used to manually rotate the control.")> _
    Public Property Bearing() As Double
        Get
            Return Me.oBearing
        End Get
        Set(ByVal Value As Double)
            ' The comparison is an exact Double test. In RotateControlToBearing the bearing is
            ' part of every satellite angle, so all offsets are recomputed. In RotateBearingArrow,
            ' CalculateSatellite does not read it and the same offsets result.
            If Me.oBearing = Value Then
                Exit Property
            End If
            Me.oBearing = Value
            If Not Me.oReceiver Is Nothing Then
                For Each s As Satellite In Me.oReceiver.Satellites
                    Me.CalculateSatellite(s)
                Next
            End If
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance"), _
     Description("Returns/sets the bearing to the next destination point (if " & _
     "any) when the RotationMode property is set to RotateControlToBearing."), _
     DefaultValue(GetType(Double), "0")> _
    Public Property DestinationBearing() As Double
        Get
            Return Me.oDestinationBearing
        End Get
        Set(ByVal Value As Double)
            ' Only the arrow angle computed inside OnPaint reads this value, so invalidating
            ' without recalculation is enough.
            If Me.oDestinationBearing = Value Then
                Exit Property
            End If
            Me.oDestinationBearing = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets if compass indicators are displayed.
    ''' </summary>
    <DefaultValue(True), _
    Category("Appearance"), _
    Description("Returns/sets if compass indicators are displayed.")> _
    Public Property IsCompassVisible() As Boolean
        Get
            Return Me.bIsCompassVisible
        End Get
        Set(ByVal Value As Boolean)
            If Me.bIsCompassVisible = Value Then
                Exit Property
            End If
            Me.bIsCompassVisible = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets if satellite PRC numbers are displayed below each satellite icon.
    ''' </summary>
    <DefaultValue(True), _
    Category("Appearance"), _
    Description("Returns/sets if satellite PRC numbers are displayed below each " & _
    "satellite icon.")> _
    Public Property IsSatellitePRCVisible() As Boolean
        Get
            Return Me.bIsSatellitePRCVisible
        End Get
        Set(ByVal Value As Boolean)
            If Me.bIsSatellitePRCVisible = Value Then
                Exit Property
            End If
            Me.bIsSatellitePRCVisible = Value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the fill color of a satellite which has no signal.
    ''' </summary>
    <DefaultValue(GetType(Color), "200, 128, 128, 128"), _
    Category("Appearance"), _
    Description("The fill color of a satellite which has no signal.")> _
    Public Property NoSignalFillColor() As Color
        Get
            Return Me.oNoSignalFillColor
        End Get
        Set(ByVal Value As Color)
            If Me.oNoSignalFillColor.Equals(Value) Then
                Exit Property
            End If
            Me.oNoSignalFillColor = Value
            ' OnPaint fills no-signal icons with oNoSignalBrush, so the brush is rebuilt for the
            ' new colour to appear.
            Me.oNoSignalBrush = New SolidBrush(Me.oNoSignalFillColor)
            Me.Invalidate()
        End Set
    End Property

    <Browsable(False)> _
    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            ' Setting the foreground colour sets both text colours at once: compass labels and PRC
            ' numbers are drawn with new brushes in this colour until CompassColor or PRCColor is
            ' set on its own.
            MyBase.ForeColor = Value
            Me.oCompassColor = Value
            Me.oCompassBrush = New SolidBrush(Me.oCompassColor)
            Me.oPRCColor = Value
            Me.oPRCBrush = New SolidBrush(Me.oPRCColor)
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the color of the outline around a satellite with no signal.
    ''' </summary>
    <DefaultValue(GetType(Color), "200, 0, 0, 0"), _
    Category("Appearance"), _
    Description("The color around a satellite which has no signal.")> _
    Public Property NoSignalOutlineColor() As Color
        Get
            Return Me.oNoSignalOutlineColor
        End Get
        Set(ByVal Value As Color)
            If Me.oNoSignalOutlineColor.Equals(Value) Then
                Exit Property
            End If
            Me.oNoSignalOutlineColor = Value
            Me.oNoSignalOutlinePen = New Pen(Me.oNoSignalOutlineColor, 1)
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the color of the line which represents the direction of travel.
    ''' </summary>
    <DefaultValue(GetType(Color), "64, 0, 0, 64"), _
    Category("Appearance"), _
    Description("The color used when drawing the arrow which indicates the " & _
    "current direction of travel.")> _
    Public Property BearingArrowColor() As Color
        Get
            Return Me.oBearingArrowColor
        End Get
        Set(ByVal Value As Color)
            If Me.oBearingArrowColor.Equals(Value) Then
                Exit Property
            End If
            Me.oBearingArrowColor = Value
            ' The 3-pixel width is kept when the pen is rebuilt, matching the initial bearing
            ' arrow pen.
            Me.oBearingArrowPen = New Pen(Me.oBearingArrowColor, 3)
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the color of the arrow which represents the bearing to the 
    ''' next destination point.
    ''' </summary>
    <Category("Appearance"), _
    Description("The color used to draw a line straight up from the center of " & _
    "the control when the RotationMode is set to " & _
    "RotateControlToBearing.  This line is otherwise invisible."), _
    DefaultValue(GetType(Color), "200, 128, 0, 0")> _
    Public Property BearingLineColor() As Color
        Get
            Return Me.oBearingLineColor
        End Get
        Set(ByVal Value As Color)
            If Me.oBearingLineColor.Equals(Value) Then
                Exit Property
            End If
            Me.oBearingLineColor = Value
            ' OnPaint draws with this pen only in RotateControlToBearing, from the centre straight
            ' up to y = 0, where the travel direction lies in that mode.
            Me.oBearingLinePen = New Pen(Me.oBearingLineColor, 1)
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the color used to draw the compass "housing".
    ''' </summary>
    <DefaultValue(GetType(Color), "128, 0, 0, 0"), _
    Category("Appearance"), _
    Description("The color used to draw the horizon and directional " & _
    "spokes.")> _
    Public Property CompassOutlineColor() As Color
        Get
            Return Me.oCompassOutlineColor
        End Get
        Set(ByVal Value As Color)
            If Me.oCompassOutlineColor.Equals(Value) Then
                Exit Property
            End If
            Me.oCompassOutlineColor = Value
            ' A pen built without a width is 1 pixel wide. This single pen draws both ellipses and
            ' all four spokes.
            Me.oCompassOutlinePen = New Pen(Me.oCompassOutlineColor)
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the color used to draw compass directions.
    ''' </summary>
    <DefaultValue(GetType(Color), "200, 0, 0, 0"), _
    Category("Appearance"), _
    Description("The color used to draw compass direction text.")> _
    Public Property CompassColor() As Color
        Get
            Return Me.oCompassColor
        End Get
        Set(ByVal Value As Color)
            If Me.oCompassColor.Equals(Value) Then
                Exit Property
            End If
            Me.oCompassColor = Value
            ' The brush is built from the CompassColor getter, which returns the value just
            ' stored.
            Me.oCompassBrush = New SolidBrush(CompassColor)
            Me.Invalidate()
        End Set
    End Property

    Public Function ShowRegistrationForm() As Boolean
        ' Validates again to obtain a licence instance and casts it to ExtendedLicense. Validate
        ' throws LicenseException when no valid licence is granted, and CType throws
        ' InvalidCastException if another licence type comes back. The result is the Boolean
        ' returned by ExtendedLicense.ShowRegistrationForm.
        Dim l As ExtendedLicense = _
            CType(LicenseManager.Validate(GetType(SatelliteViewer), Me), _
            ExtendedLicense)
        Return l.ShowRegistrationForm()
    End Function

    ''' <summary>
    ''' Returns/sets the color used to draw satellite Pseudo-Random Codes (PRC).
    ''' </summary>
    <DefaultValue(GetType(Color), "200, 0, 0, 0"), _
    Category("Appearance"), _
    Description("The color used to draw Pseudo-Random Code (PRC) numbers below " & _
    "each satellite icon.")> _
    Public Property PRCColor() As Color
        Get
            Return Me.oPRCColor
        End Get
        Set(ByVal Value As Color)
            If Me.oPRCColor.Equals(Value) Then
                Exit Property
            End If
            Me.oPRCColor = Value
            ' OnPaint draws PRC numbers with oPRCBrush, so the brush is rebuilt from the value
            ' just stored.
            Me.oPRCBrush = New SolidBrush(PRCColor)
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the fill color of a satellite which has a weak signal.
    ''' </summary>
    <Category("Appearance"), _
     Description("The fill color of a satellite which has a weak signal."), _
     DefaultValue(GetType(Color), "200, 255, 0, 0")> _
    Public Property PoorSignalFillColor() As Color
        Get
            Return Me.oPoorSignalFillColor
        End Get
        Set(ByVal Value As Color)
            If Me.oPoorSignalFillColor.Equals(Value) Then
                Exit Property
            End If
            Me.oPoorSignalFillColor = Value
            ' The weak-signal fill brush is replaced because painting reads the brush, not
            ' oPoorSignalFillColor.
            Me.oPoorSignalBrush = New SolidBrush(Me.oPoorSignalFillColor)
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the color around a satellite which has a weak signal.
    ''' </summary>
    <Category("Appearance"), _
    Description("The color around a satellite which has a weak signal."), _
    DefaultValue(GetType(Color), "200, 0, 0, 0")> _
    Public Property PoorSignalOutlineColor() As Color
        Get
            Return Me.oPoorSignalOutlineColor
        End Get
        Set(ByVal Value As Color)
            If Me.oPoorSignalOutlineColor.Equals(Value) Then
                Exit Property
            End If
            Me.oPoorSignalOutlineColor = Value
            Me.oPoorSignalOutlinePen = New Pen(Me.oPoorSignalOutlineColor, 1)
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance"), _
    Description("The fill color of a satellite which has a decent signal."), _
    DefaultValue(GetType(Color), "200, 255, 255, 0")> _
    Public Property ModerateSignalFillColor() As Color
        Get
            Return Me.oModerateSignalFillColor
        End Get
        Set(ByVal Value As Color)
            If Me.oModerateSignalFillColor.Equals(Value) Then
                Exit Property
            End If
            Me.oModerateSignalFillColor = Value
            ' The moderate-signal icons are filled with this brush, so it has to follow the
            ' colour.
            Me.oModerateSignalBrush = New SolidBrush(Me.oModerateSignalFillColor)
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance"), _
    Description("The color around a satellite which has a moderate signal."), _
    DefaultValue(GetType(Color), "200, 0, 0, 0")> _
    Public Property ModerateSignalOutlineColor() As Color
        Get
            Return Me.oModerateSignalOutlineColor
        End Get
        Set(ByVal Value As Color)
            If Me.oModerateSignalOutlineColor.Equals(Value) Then
                Exit Property
            End If
            Me.oModerateSignalOutlineColor = Value
            ' The rebuilt outline pen stays 1 pixel wide, like the other rating outlines.
            Me.oModerateSignalOutlinePen = _
                New Pen(Me.oModerateSignalOutlineColor, 1)
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance"), _
    Description("The fill color of a satellite which has a strong signal."), _
    DefaultValue(GetType(Color), "200, 0, 255, 0")> _
    Public Property GoodSignalFillColor() As Color
        Get
            Return Me.oGoodSignalFillColor
        End Get
        Set(ByVal Value As Color)
            If Me.oGoodSignalFillColor.Equals(Value) Then
                Exit Property
            End If
            Me.oGoodSignalFillColor = Value
            ' This brush fills icons rated Good and icons rated Excellent.
            Me.oGoodSignalBrush = New SolidBrush(Me.oGoodSignalFillColor)
            Me.Invalidate()
        End Set
    End Property

    <Category("Appearance"), _
    Description("The color around a satellite which has a good signal."), _
    DefaultValue(GetType(Color), "200, 0, 0, 0")> _
    Public Property GoodSignalOutlineColor() As Color
        Get
            Return Me.oGoodSignalOutlineColor
        End Get
        Set(ByVal Value As Color)
            If Me.oGoodSignalOutlineColor.Equals(Value) Then
                Exit Property
            End If
            Me.oGoodSignalOutlineColor = Value
            ' This pen outlines icons rated Good and icons rated Excellent.
            Me.oGoodSignalOutlinePen = New Pen(Me.oGoodSignalOutlineColor, 1)
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the color used to draw the line from the satellite to the 
    ''' center of the control, if the satellite is involved in a fix solution.
    ''' </summary>
    <Category("Appearance"), _
    Description("The color used to draw the line from a satellite to the " & _
    "center if the satellite is involved in a fix solution."), _
    DefaultValue(GetType(Color), "200, 0, 255, 0")> _
    Public Property FixLineColor() As Color
        Get
            Return Me.oFixLineColor
        End Get
        Set(ByVal Value As Color)
            If Me.oFixLineColor.Equals(Value) Then
                Exit Property
            End If
            Me.oFixLineColor = Value
            ' The rebuilt pen keeps the 5-pixel width. Fix lines are drawn before the icons, so
            ' the icons cover their outer ends.
            Me.oFixLinePen = New Pen(Me.oFixLineColor, 5)
            Me.Invalidate()
        End Set
    End Property

#End Region

#Region " Internal Properties "

    <Browsable(False)> _
    Public Property Receiver() As Receiver
        Get
            Return Me.oReceiver
        End Get
        Set(ByVal Value As Receiver)
            ' Assigning a WithEvents field unhooks the handlers from the old receiver and
            ' hooks them to the new one. After that the layout pass is rerun, and the new
            ' receiver's satellites are placed (the centre setters skip an unchanged size).
            Me.oReceiver = Value
            SatelliteViewer_Resize(Nothing, Nothing)
            If Not Me.oReceiver Is Nothing Then
                For Each s As Satellite In Me.oReceiver.Satellites
                    Me.CalculateSatellite(s)
                Next
            End If
        End Set
    End Property

#End Region

#Region " Event Handlers "

    Private Sub SatelliteViewer_Resize(ByVal sender As Object, _
            ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            ' Writing through CenterX and CenterY rather than the fields is what recalculates the
            ' cached satellite offsets. The sender and e arguments are never read, so the
            ' constructor and the Receiver setter can pass Nothing. Width 150 gives QuarterWidth
            ' 38 (37.5 rounds to even), HalfWidth 74 and centre 75.
            QuarterWidth = CInt(Me.Width / 4)
            HalfWidth = CInt(Me.Width / 2 - 1)
            QuarterHeight = CInt(Me.Height / 4)
            HalfHeight = CInt(Me.Height / 2 - 1)
            Me.CenterX = CSng(Me.Width / 2)
            Me.CenterY = CSng(Me.Height / 2)
        Catch ex As Exception
            ' Any failure is rethrown wrapped, with the original kept as InnerException.
            Throw New Exception("Unable to resize: ", ex)
        End Try
    End Sub

#Region " Paint Methods "

    Private Sub DrawCenteredText(ByVal g As Graphics, ByVal Text As String, _
            ByVal Font As Font, _
            ByVal Brush As Brush, ByVal CenterX As Double, _
            ByVal CenterY As Double)

        Dim DrawX As Double, DrawY As Double
        With g
            ' The measured string is centred on the requested point and then clamped inside the
            ' control. Example: text 30 pixels wide centred at x = 190 on a 200-pixel control
            ' starts at 175, and the right clamp moves it to 170. The right clamp runs after the
            ' left one, so text wider than the control gets a negative x.
            With .MeasureString(Text, Font)
                DrawX = CenterX - .Width / 2
                If DrawX < 0 Then
                    DrawX = 0
                End If
                If DrawX + .Width > Me.Width Then
                    DrawX = Me.Width - .Width
                End If

                DrawY = CenterY - .Height / 2
                If DrawY < 0 Then
                    DrawY = 0
                End If
                If DrawY + .Height > Me.Height Then
                    DrawY = Me.Height - .Height
                End If
            End With

            .DrawString(Text, Font, Brush, CType(DrawX, Single), _
                CType(DrawY, Single))
        End With

    End Sub

    ''' <summary>
    ''' OnPaint calls this last with the same PaintEventArgs, so an override draws over satellites
    ''' and fix lines. It is skipped while no Receiver is attached, because OnPaint returns before
    ''' reaching it.
    ''' </summary>
    Public Overridable Sub OnPaintAdornments(ByVal pe As System.Windows.Forms.PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            Dim g As Graphics = e.Graphics
            Dim Rotation As Double
            Dim X As Single
            Dim Y As Single
            Dim X2 As Single
            Dim Y2 As Single
            Dim ArrowRotation As Double
            Dim s As Satellite
            Dim i As Integer
            Dim DrawX As Single, DrawY As Single

            Select Case Me.RotationMode
                Case RotationMode.RotateBearingArrow
                    ' Rotation is the screen angle of north. A compass angle a is placed at the
                    ' centre plus (sin(Rotation - a) * rx, cos(Rotation - a) * ry). With 180, a =
                    ' 0 gives (0, -ry), the top, and a = 270 gives (-rx, 0), the left. Adding the
                    ' bearing brings the travel direction to the top; a bearing of 45 turns north
                    ' 45 degrees anticlockwise.
                    Rotation = 180
                Case RotationMode.RotateControlToBearing
                    Rotation = 180 + Me.oBearing
            End Select

            With g
                .SmoothingMode = SmoothingMode.AntiAlias
                .TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

                ' Without a background image the surface is cleared to BackColor. Otherwise the
                ' image is stretched over the whole control and replaces the clear.
                If Me.BackgroundImage Is Nothing Then
                    .Clear(Me.BackColor)
                Else
                    .DrawImage(Me.BackgroundImage, 0, 0, Me.Width, Me.Height)
                End If

                ' The first ellipse is the horizon, inscribed in the control. The second sits at
                ' half radius and marks 45 degrees of elevation, because radius grows with 90
                ' minus elevation.
                .DrawEllipse(Me.oCompassOutlinePen, 0, 0, _
                    Me.Width - 1, Me.Height - 1)
                .DrawEllipse(Me.oCompassOutlinePen, Me.QuarterWidth, _
                    Me.QuarterHeight, Me.HalfWidth, Me.HalfHeight)

                'draw horizon and directional spokes

                '0 to 180 degrees
                X = CType(Sin((Rotation - 0) * PiRadians) * Me.pCenterX, Single)
                ' Each spoke joins the horizon points at angles a and a + 180 through the centre.
                ' The labels use a radius 5 pixels shorter and are then clamped by
                ' DrawCenteredText.
                Y = CType(Cos((Rotation - 0) * PiRadians) * Me.pCenterY, Single)
                X2 = CType(Sin((Rotation - 180) * PiRadians) * Me.pCenterX, Single)
                Y2 = CType(Cos((Rotation - 180) * PiRadians) * Me.pCenterY, Single)

                .DrawLine(Me.oCompassOutlinePen, Me.pCenterX + X, Me.pCenterY + Y, _
                    Me.pCenterX + X2, Me.pCenterY + Y2)

                ' Labels are optional, but the spokes themselves are always drawn.
                If Me.IsCompassVisible Then
                    X = CType(Sin((Rotation - 0) * PiRadians) * (Me.pCenterX - 5), Single)
                    Y = CType(Cos((Rotation - 0) * PiRadians) * (Me.pCenterY - 5), Single)
                    X2 = CType(Sin((Rotation - 180) * PiRadians) * (Me.pCenterX - 5), Single)
                    Y2 = CType(Cos((Rotation - 180) * PiRadians) * (Me.pCenterY - 5), Single)

                    DrawCenteredText(g, "N", Me.oCompassFont, _
                        Me.oCompassBrush, Me.pCenterX + X, _
                        Me.pCenterY + Y)
                    DrawCenteredText(g, "S", Me.oCompassFont, _
                        Me.oCompassBrush, Me.pCenterX + X2, _
                        Me.pCenterY + Y2)
                End If

                '90 to 270 degrees
                X = CType(Sin((Rotation - 90) * PiRadians) * Me.pCenterX, Single)
                Y = CType(Cos((Rotation - 90) * PiRadians) * Me.pCenterY, Single)
                X2 = CType(Sin((Rotation - 270) * PiRadians) * Me.pCenterX, Single)
                Y2 = CType(Cos((Rotation - 270) * PiRadians) * Me.pCenterY, Single)

                .DrawLine(Me.oCompassOutlinePen, Me.pCenterX + X, Me.pCenterY + Y, _
                    Me.pCenterX + X2, Me.pCenterY + Y2)

                If Me.IsCompassVisible Then
                    X = CType(Sin((Rotation - 90) * PiRadians) * (Me.pCenterX - 5), Single)
                    Y = CType(Cos((Rotation - 90) * PiRadians) * (Me.pCenterY - 5), Single)
                    X2 = CType(Sin((Rotation - 270) * PiRadians) * (Me.pCenterX - 5), Single)
                    Y2 = CType(Cos((Rotation - 270) * PiRadians) * (Me.pCenterY - 5), Single)

                    DrawCenteredText(g, "E", Me.oCompassFont, _
                        Me.oCompassBrush, Me.pCenterX + X, _
                        Me.pCenterY + Y)
                    DrawCenteredText(g, "W", Me.oCompassFont, _
                        Me.oCompassBrush, Me.pCenterX + X2, _
                        Me.pCenterY + Y2)
                End If

                '45 to 225 degrees
                X = CType(Sin((Rotation - 45) * PiRadians) * Me.pCenterX, Single)
                Y = CType(Cos((Rotation - 45) * PiRadians) * Me.pCenterY, Single)
                X2 = CType(Sin((Rotation - 225) * PiRadians) * Me.pCenterX, Single)
                Y2 = CType(Cos((Rotation - 225) * PiRadians) * Me.pCenterY, Single)

                .DrawLine(Me.oCompassOutlinePen, Me.pCenterX + X, Me.pCenterY + Y, _
                    Me.pCenterX + X2, Me.pCenterY + Y2)

                If Me.IsCompassVisible Then
                    X = CType(Sin((Rotation - 45) * PiRadians) * (Me.pCenterX - 5), Single)
                    Y = CType(Cos((Rotation - 45) * PiRadians) * (Me.pCenterY - 5), Single)
                    X2 = CType(Sin((Rotation - 225) * PiRadians) * (Me.pCenterX - 5), Single)
                    Y2 = CType(Cos((Rotation - 225) * PiRadians) * (Me.pCenterY - 5), Single)

                    DrawCenteredText(g, "NE", Me.oCompassFont, _
                        Me.oCompassBrush, Me.pCenterX + X, _
                        Me.pCenterY + Y)
                    DrawCenteredText(g, "SW", Me.oCompassFont, _
                        Me.oCompassBrush, Me.pCenterX + X2, _
                        Me.pCenterY + Y2)
                End If

                '135 to 315 degrees
                X = CType(Sin((Rotation - 135) * PiRadians) * Me.pCenterX, Single)
                Y = CType(Cos((Rotation - 135) * PiRadians) * Me.pCenterY, Single)
                X2 = CType(Sin((Rotation - 315) * PiRadians) * Me.pCenterX, Single)
                Y2 = CType(Cos((Rotation - 315) * PiRadians) * Me.pCenterY, Single)

                .DrawLine(Me.oCompassOutlinePen, Me.pCenterX + X, Me.pCenterY + Y, _
                    Me.pCenterX + X2, Me.pCenterY + Y2)

                If Me.IsCompassVisible Then
                    X = CType(Sin((Rotation - 135) * PiRadians) * (Me.pCenterX - 5), Single)
                    Y = CType(Cos((Rotation - 135) * PiRadians) * (Me.pCenterY - 5), Single)
                    X2 = CType(Sin((Rotation - 315) * PiRadians) * (Me.pCenterX - 5), Single)
                    Y2 = CType(Cos((Rotation - 315) * PiRadians) * (Me.pCenterY - 5), Single)

                    DrawCenteredText(g, "SE", Me.oCompassFont, _
                        Me.oCompassBrush, Me.pCenterX + X, _
                        Me.pCenterY + Y)
                    DrawCenteredText(g, "NW", Me.oCompassFont, _
                        Me.oCompassBrush, Me.pCenterX + X2, _
                        Me.pCenterY + Y2)
                End If

                ' In this mode the top of the chart is the travel direction, and this line marks
                ' it.
                If Me.RotationMode = RotationMode.RotateControlToBearing Then
                    .DrawLine(Me.oBearingLinePen, Me.pCenterX, Me.pCenterY, _
                        Me.pCenterX, 0)
                End If

                ' With no receiver attached, painting stops here: no arrow, fix lines, satellites
                ' or adornments are drawn.
                If Me.oReceiver Is Nothing Then
                    Exit Sub
                End If

                ' In RotateBearingArrow, ArrowRotation = 180 - bearing, so the arrow points to the
                ' bearing on a north-up chart. In RotateControlToBearing, ArrowRotation = 180 +
                ' bearing - destination, so the arrow points to the destination relative to
                ' travel at the top.
                Select Case Me.lRotationMode
                    Case RotationMode.RotateBearingArrow
                        ArrowRotation = Rotation - Me.oBearing
                    Case RotationMode.RotateControlToBearing
                        ' Example: bearing 45 and destination 90 give ArrowRotation 135, so sin is
                        ' about 0.71 and cos about -0.71. The arrow then points up and to the
                        ' right, 45 degrees clockwise of the travel direction.
                        ArrowRotation = Rotation - Me.oDestinationBearing
                End Select

                'draw bearing arrow
                X = CType(Sin(ArrowRotation * PiRadians) * (Me.pCenterX - 10), Single)
                Y = CType(Cos(ArrowRotation * PiRadians) * (Me.pCenterY - 10), Single)

                ' The shaft ends 10 pixels inside the horizon. Each head stroke runs from that tip
                ' to a point 3 degrees aside and 20 pixels inside, so on a 300-pixel control the
                ' tip is at radius 140 and the head ends at radius 130.
                .DrawLine(Me.oBearingArrowPen, Me.pCenterX, Me.pCenterY, _
                Me.pCenterX + X, Me.pCenterY + Y)

                'draw left arrow-head
                X2 = CType(Sin((ArrowRotation - 3) * PiRadians) * (Me.pCenterX - 20), Single)
                Y2 = CType(Cos((ArrowRotation - 3) * PiRadians) * (Me.pCenterY - 20), Single)

                .DrawLine(Me.oBearingArrowPen, Me.pCenterX + X, _
                    Me.pCenterY + Y, Me.pCenterX + X2, Me.pCenterY + Y2)

                'draw right arrow-head
                X2 = CType(Sin((ArrowRotation + 3) * PiRadians) * (Me.pCenterX - 20), Single)
                Y2 = CType(Cos((ArrowRotation + 3) * PiRadians) * (Me.pCenterY - 20), Single)

                .DrawLine(Me.oBearingArrowPen, Me.pCenterX + X, _
                    Me.pCenterY + Y, Me.pCenterX + X2, Me.pCenterY + Y2)

                ' The waiting text is centred over the arrow while the receiver reports no
                ' position yet. Satellites are still drawn after it.
                If Me.oReceiver.IsWaitingForPosition Then
                    DrawCenteredText(g, "Acquiring, please wait...", _
                       Me.oCompassFont, Me.oCompassBrush, Me.pCenterX, Me.pCenterY)
                End If

                'draw fix lines
                For Each s In Me.Receiver.Satellites
                    ' Fix lines get their own first pass so that icons drawn in the next loop
                    ' cover them. A line is drawn only for a satellite with positive azimuth and
                    ' elevation that reports IsFixObtained.
                    i = s.Index
                    If s.Azimuth.DecimalDegrees > 0 And s.Elevation.DecimalDegrees > 0 Then
                        If s.IsFixObtained Then
                            .DrawLine(Me.oFixLinePen, Me.pCenterX + Me.SatelliteX(i), _
                                Me.pCenterY + Me.SatelliteY(i), _
                                Me.pCenterX, Me.pCenterY)
                        End If
                    End If
                Next

                'draw satellites
                For Each s In Me.oReceiver.Satellites
                    i = s.Index
                    ' The position comes from the cached offsets, so it reflects the last
                    ' CalculateSatellite call for this Index.
                    DrawX = Me.pCenterX + Me.SatelliteX(i)
                    DrawY = Me.pCenterY + Me.SatelliteY(i)
                    ' A satellite with azimuth or elevation at zero or below is skipped, both icon
                    ' and PRC number.
                    If s.Azimuth.DecimalDegrees > 0 And s.Elevation.DecimalDegrees > 0 Then
                        Dim b As Brush, p As Pen
                        ' b and p are assigned for each of the five ratings.
                        Select Case s.SignalToNoiseRatio.Rating
                            Case SignalToNoiseRatioRating.None
                                b = Me.oNoSignalBrush
                                p = Me.oNoSignalOutlinePen
                            Case SignalToNoiseRatioRating.Poor
                                b = Me.oPoorSignalBrush
                                p = Me.oPoorSignalOutlinePen
                            Case SignalToNoiseRatioRating.Moderate
                                b = Me.oModerateSignalBrush
                                p = Me.oModerateSignalOutlinePen
                            Case SignalToNoiseRatioRating.Good, SignalToNoiseRatioRating.Excellent
                                b = Me.oGoodSignalBrush
                                p = Me.oGoodSignalOutlinePen
                        End Select
                        ' The icon is built around (DrawX, DrawY): a 10x10 body circle, and two
                        ' 5x16 panels spanning DrawX-10 to DrawX-5 and DrawX+5 to DrawX+10, from
                        ' DrawY-8 to DrawY+8. Outlines are drawn after the fills so they stay
                        ' visible.
                        .FillEllipse(b, DrawX - 5, _
                            DrawY - 5, _
                            10, 10)
                        .FillRectangle(b, DrawX - 10, _
                            DrawY - 8, _
                            5, 16)
                        .FillRectangle(b, DrawX + 5, _
                            DrawY - 8, _
                            5, 16)

                        .DrawEllipse(p, DrawX - 5, _
                            DrawY - 5, _
                            10, 10)
                        .DrawRectangle(p, DrawX - 10, _
                            DrawY - 8, _
                            5, 16)
                        .DrawRectangle(p, DrawX + 5, _
                            DrawY - 8, _
                            5, 16)

                        If Me.IsSatellitePRCVisible Then
                            ' The PRC number is centred 16 pixels below the icon centre, just
                            ' under the panels, and clamped inside the control.
                            DrawCenteredText(g, s.PseudoRandomCode.ToString(), _
                                Me.oPRCFont, Me.oPRCBrush, _
                                DrawX, DrawY + 16)
                        End If
                    End If
                Next

                OnPaintAdornments(e)
            End With
        Catch ex As Exception
            ' Any drawing failure, including one thrown by an OnPaintAdornments override, is
            ' rethrown wrapped with the original as InnerException.
            Throw New Exception("Unable to render control: ", ex)
        End Try
    End Sub

#End Region

    Private Sub SatelliteViewer_NeedRedraw(ByVal sender As Object, _
            ByVal e As System.EventArgs) Handles MyBase.FontChanged, _
            MyBase.BackColorChanged, _
            MyBase.BackgroundImageChanged, _
            oReceiver.Acquiring
        ' These events change appearance only, so a repaint suffices and no offsets are
        ' recalculated. Acquiring from the receiver is handled the same way.
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Converts degrees to radians: 90 * PiRadians = PI/2, the form that Sin and Cos expect.
    ''' </summary>
    Private Const PiRadians As Double = Math.PI / 180

    ''' <summary>
    ''' Computes a satellite's pixel offset from the centre and stores it under its Index. The angle
    ''' 180 - azimuth, plus the bearing when the chart turns, makes X = sin(azimuth - bearing) * r
    ''' and Y = -cos(azimuth - bearing) * r. Example: RotateControlToBearing, bearing 90, azimuth
    ''' 90, elevation 0 on a 200x200 control gives angle 180, X = 0 and Y = -100, so the satellite
    ''' sits on the top edge, straight ahead.
    ''' </summary>
    Private Sub CalculateSatellite(ByVal Satellite As Satellite)

        With Satellite
            Dim RotationRadians, Radius As Double

            Select Case Me.RotationMode
                Case RotationMode.RotateBearingArrow
                    RotationRadians = (180 - .Azimuth.DecimalDegrees) * PiRadians
                Case RotationMode.RotateControlToBearing
                    RotationRadians = (180 + Me.oBearing - .Azimuth.DecimalDegrees) * PiRadians
            End Select

            ' The zenith distance serves as the radius: elevation 90 gives 0 (the centre), 45
            ' gives the inner ring and 0 gives the horizon.
            Radius = 90 - .Elevation.DecimalDegrees

            SatelliteX(.Index) = CType(Sin(RotationRadians) * Radius * (Me.CenterX / 90), Single)
            SatelliteY(.Index) = CType(Cos(RotationRadians) * Radius * (Me.CenterY / 90), Single)
        End With

    End Sub

    Private Sub oReceiver_SatelliteAzimuthChanged(ByVal sender As Object, _
            ByVal e As FenbeRex.GPS.SatelliteEventArgs) Handles oReceiver.SatelliteAzimuthChanged, _
                                                                   oReceiver.SatelliteElevationChanged
        ' Only azimuth and elevation move an icon, so this handler recalculates just that
        ' satellite's offset before repainting.
        Me.CalculateSatellite(e.Satellite)
        Me.Invalidate()
    End Sub

    Private Sub oReceiver_SatelliteChanged(ByVal sender As Object, _
            ByVal e As FenbeRex.GPS.SatelliteEventArgs) Handles oReceiver.SatelliteFixObtained, _
                                                                   oReceiver.SatelliteFixLost, _
                                                                   oReceiver.SatellitePseudoRandomCodeChanged, _
                                                                   oReceiver.SatelliteSignalToNoiseRatioChanged
        ' Fix state, PRC and signal rating are read directly while painting, so invalidating is
        ' enough.
        Me.Invalidate()
    End Sub

    Private Sub oReceiver_BearingChanged(ByVal sender As Object, _
            ByVal e As FenbeRex.GPS.AzimuthEventArgs) _
            Handles oReceiver.BearingChanged
        ' Setting Bearing returns early on an unchanged value and otherwise recalculates every
        ' offset and invalidates. The Invalidate below requests a repaint even when the bearing
        ' did not change.
        Me.Bearing = e.Azimuth.DecimalDegrees
        Me.Invalidate()
    End Sub

#End Region

End Class

' Draws a circular sky chart of GPS satellites as a Windows Forms user control. The chart has an
' outer ellipse for the horizon, an inner ring at half radius, compass spokes and labels, a
' travel-direction arrow, and one icon per satellite coloured by its signal rating. A Receiver is
' attached through the Receiver property, and its events either recompute one satellite's cached
' pixel offset through CalculateSatellite or only request a repaint. Resizing updates the centre
' through CenterX and CenterY, whose setters push every satellite through CalculateSatellite
' again. OnPaint reads only the cached offsets, pens, brushes and fonts held in fields, so a
' setter that changes geometry must recalculate offsets before invalidating.
Imports FenbeRex.Gps, System.Windows.Forms, System.Drawing, System.Drawing.Drawing2D, System.Text, System.Threading, Xheo.Licensing, System.ComponentModel

''' <summary>
''' Displays a graphic representation of GPS satellites
''' </summary>
<ToolboxBitmap(GetType(SatelliteViewer), "ToolBoxBitmap.bmp"), LicenseProvider(GetType(ExtendedLicenseProvider)), Designer(GetType(SatelliteViewerDesigner))> _
Public Class SatelliteViewer
    Inherits System.Windows.Forms.UserControl

#Region "Internal members"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach to whichever Receiver is assigned.
    ''' While it is Nothing, OnPaint draws only the compass: no arrow, fix lines, satellites or
    ''' adornments.
    ''' </summary>
    Dim WithEvents oReceiver As Receiver
    Dim SatelliteAzimuth(12) As Double, SatelliteElevation(12) As Double
    ''' <summary>
    ''' Pixel offsets of each satellite from the chart centre, indexed by Satellite.Index.
    ''' CalculateSatellite writes them and OnPaint reads them. The upper bound of 12 gives 13 slots,
    ''' so an Index outside 0 to 12 throws IndexOutOfRangeException wherever these arrays are
    ''' touched.
    ''' </summary>
    Dim SatelliteX(12) As Single, SatelliteY(12) As Single
    ''' <summary>
    ''' QuarterWidth and QuarterHeight are the top-left corner of the inner ring, and HalfWidth and
    ''' HalfHeight are its size, so the ring sits at half the horizon radius. With radius
    ''' proportional to 90 minus elevation, that ring marks 45 degrees of elevation. For Width 200:
    ''' QuarterWidth 50, HalfWidth 99, so the ring spans x 50 to 149. Convert.ToInt32 rounds halves
    ''' to even, so Width 202 gives QuarterWidth 50, not 51.
    ''' </summary>
    Dim QuarterWidth As Integer = Convert.ToInt32(Width / 4), QuarterHeight As Integer = Convert.ToInt32(Height / 4), _
        HalfWidth As Integer = Convert.ToInt32((Width / 2) - 1), HalfHeight As Integer = Convert.ToInt32((Height / 2) - 1)
    ''' <summary>
    ''' Chart centre, which is also the horizon radius on each axis. CalculateSatellite scales
    ''' offsets by pCenterX/90 and pCenterY/90 per degree of zenith distance, so a non-square
    ''' control draws an elliptical chart.
    ''' </summary>
    Dim pCenterX As Single = (Width / 2), pCenterY As Single = (Height / 2)
    ''' <summary>
    ''' Each colour is paired with the pen or brush that OnPaint actually uses, and OnPaint reads
    ''' only the pen or brush. A colour setter must therefore rebuild its pen or brush for the
    ''' change to show. The fix line pen is 5 pixels wide.
    ''' </summary>
    Dim oFixLineColor As Color = Color.FromArgb(200, 0, 255, 0), oFixLinePen As Pen = New Pen(oFixLineColor, 5)
    Dim oCompassColor As Color = Color.FromArgb(200, 0, 0, 0), oCompassBrush As SolidBrush = New SolidBrush(oCompassColor)
    Dim oPrcColor As Color = Color.FromArgb(200, 0, 0, 0), oPrcBrush As SolidBrush = New SolidBrush(oPrcColor)
    ''' <summary>
    ''' An alpha of 64 out of 255 draws the 3-pixel bearing arrow at roughly a quarter opacity over
    ''' the spokes behind it.
    ''' </summary>
    Dim oBearingArrowColor As Color = Color.FromArgb(64, 0, 0, 64), oBearingArrowPen As Pen = New Pen(oBearingArrowColor, 3)
    Dim oBearingLineColor As Color = Color.FromArgb(200, 128, 0, 0), oBearingLinePen As Pen = New Pen(oBearingLineColor, 1)
    Dim oCompassOutlineColor As Color = Color.FromArgb(128, 0, 0, 0), oCompassOutlinePen As Pen = New Pen(oCompassOutlineColor)
    ''' <summary>
    ''' Each signal rating has one fill brush and one 1-pixel outline pen, and OnPaint picks the
    ''' pair from SignalToNoiseRatio.Rating. All four outlines start as the same 200-alpha black.
    ''' </summary>
    Dim oNoSignalFillColor As Color = Color.FromArgb(200, 128, 128, 128), oNoSignalOutlineColor As Color = Color.FromArgb(200, 0, 0, 0), _
        oNoSignalOutlinePen As Pen = New Pen(oNoSignalOutlineColor, 1), oNoSignalBrush As SolidBrush = New SolidBrush(oNoSignalFillColor)
    Dim oPoorSignalFillColor As Color = Color.FromArgb(200, 255, 0, 0), oPoorSignalOutlineColor As Color = Color.FromArgb(200, 0, 0, 0), _
        oPoorSignalOutlinePen As Pen = New Pen(oPoorSignalOutlineColor, 1), oPoorSignalBrush As SolidBrush = New SolidBrush(oPoorSignalFillColor)
    Dim oModerateSignalFillColor As Color = Color.FromArgb(200, 255, 255, 0), oModerateSignalOutlineColor As Color = Color.FromArgb(200, 0, 0, 0), _
        oModerateSignalOutlinePen As Pen = New Pen(oModerateSignalOutlineColor, 1), oModerateSignalBrush As SolidBrush = New SolidBrush(oModerateSignalFillColor)
    Dim oGoodSignalFillColor As Color = Color.FromArgb(200, 0, 255, 0), oGoodSignalOutlineColor As Color = Color.FromArgb(200, 0, 0, 0), _
        oGoodSignalOutlinePen As Pen = New Pen(oGoodSignalOutlineColor, 1), oGoodSignalBrush As SolidBrush = New SolidBrush(oGoodSignalFillColor)
    ''' <summary>
    ''' Both fonts take the control's Font object at construction and keep it. A later change to
    ''' Font raises FontChanged, which repaints but does not replace these two fields.
    ''' </summary>
    Dim oCompassFont As Font = Font, oPrcFont As Font = Font
    Dim bIsCompassVisible As Boolean = True, bIsSatellitePrcVisible As Boolean = True
    ''' <summary>
    ''' The default mode keeps north at the top and turns only the arrow.
    ''' </summary>
    Dim lRotationMode As RotationMode = RotationMode.RotateBearingArrow
    ''' <summary>
    ''' Both values are in degrees. oBearing turns the whole chart in RotateControlToBearing and
    ''' turns the arrow in RotateBearingArrow. oDestinationBearing is read only for the arrow in
    ''' RotateControlToBearing.
    ''' </summary>
    Dim oBearing As Double, oDestinationBearing As Double
    ''' <summary>
    ''' Converts degrees to radians: 180 * PiRadians = Math.PI, so 90 degrees becomes PI/2 before
    ''' going to Math.Sin or Math.Cos.
    ''' </summary>
    Const PiRadians As Double = Math.PI / 180
#End Region

    Public Sub New()
        ' LicenseManager.Validate throws LicenseException when no valid licence is granted, so
        ' construction stops before the component is initialised or any layout is computed.
        pLicense = LicenseManager.Validate(GetType(SatelliteViewer), Me)

        ' This call is required by the Windows Form Designer. 
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SatelliteViewer_Resize(Nothing, Nothing)

        ' ResizeRedraw repaints the whole surface on every size change. UserPaint together with
        ' AllPaintingInWmPaint keeps all drawing, background included, inside OnPaint.
        ' DoubleBuffer composes the many draw calls off-screen before showing them.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
    End Sub

    ''' <summary>
    ''' Returns/sets the font used to display compass directions.
    ''' </summary>
    <Description("Returns/sets the font used to display compass directions."), DefaultValue(GetType(Font), _
     "Microsoft Sans Serif, 8.25pt"), Category("Appearance")> _
    Public Property CompassFont() As Font
        Get
            Return oCompassFont
        End Get
        Set(ByVal Value As Font)

            ' Font setters share one pattern: an equal value returns without queuing a repaint;
            ' otherwise the value is stored and Invalidate makes the next OnPaint use it. Fonts do
            ' not affect satellite offsets, so no recalculation is needed.
            If oCompassFont.Equals(Value) Then
                Exit Property
            End If

            oCompassFont = Value
            Invalidate()

        End Set
    End Property

    Friend Property CenterX() As Single
        Get
            Return pCenterX
        End Get
        Set(ByVal Value As Single)
            ' CenterX is both the centre and the horizontal radius, so a changed value rescales
            ' every cached offset. An unchanged value returns at once, which is why the Receiver
            ' setter runs its own recalculation. Any exception raised while recalculating is
            ' caught and dropped, with pCenterX already updated.
            If pCenterX = Value Then Exit Property
            Try

                pCenterX = Value
                If oReceiver Is Nothing Then Exit Property

                For Each q As Satellite In oReceiver.Satellites
                    CalculateSatellite(q)
                Next

            Catch ex As Exception

            End Try
        End Set
    End Property

    Friend Property CenterY() As Single
        Get
            Return pCenterY
        End Get
        Set(ByVal Value As Single)
            ' During a resize CenterX is set before CenterY. Satellites are therefore computed
            ' once with the new X radius and the old Y radius, then computed again with both new.
            If pCenterY = Value Then Exit Property

            Try

                pCenterY = Value
                If oReceiver Is Nothing Then Exit Property

                For Each q As Satellite In oReceiver.Satellites
                    CalculateSatellite(q)
                Next

            Catch ex As Exception

            End Try

        End Set
    End Property

    ''' <summary>
    ''' Font property is hidden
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

    ''' <summary>
    ''' Returns/sets whether the bearing arrow rotates to the current bearing, or if the entire control rotates so that the current bearing is straight up.
    ''' </summary>
    <Description("Returns/sets whether the bearing arrow rotates to the current bearing, or if the entire control rotates so that the current bearing is straight up."), _
     DefaultValue(RotationMode.RotateBearingArrow), Category("Behavior")> _
    Public Property RotationMode() As RotationMode
        Get
            Return lRotationMode
        End Get
        Set(ByVal Value As RotationMode)

            If lRotationMode = Value Then
                Exit Property
            End If

            lRotationMode = Value

            ' The satellite offsets hold the rotation of the mode, so they are recalculated.
            If Not oReceiver Is Nothing Then
                For Each q As Satellite In oReceiver.Satellites
                    CalculateSatellite(q)
                Next
            End If

            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the font used to display the numeric Pseudo-Random Code (Prc) of each satellite.
    ''' </summary>
    <Description("Returns/sets the font used to display the numeric Pseudo-Random Code (Prc) of each satellite."), _
     DefaultValue(GetType(Font), "Microsoft Sans Serif, 8.25pt"), Category("Appearance")> _
    Public Property PrcFont() As Font
        Get
            Return oPrcFont
        End Get
        Set(ByVal Value As Font)

            If oPrcFont.Equals(Value) Then
                Exit Property
            End If

            oPrcFont = Value
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the current direction of travel.  This can also be used to manually rotate the control.
    ''' </summary>
    <Description("Returns/sets the current direction of travel.  This can also be used to manually rotate the control."), _
     DefaultValue(GetType(Double), "0"), Category("Appearance")> _
    Public Property Bearing() As Double
        Get
            Return oBearing
        End Get
        Set(ByVal Value As Double)

            ' The comparison is an exact Double test, so only a bit-identical value is skipped. In
            ' RotateControlToBearing the bearing enters every satellite's angle, so all offsets
            ' must be recomputed. In RotateBearingArrow, CalculateSatellite ignores the bearing
            ' and the loop reproduces the same offsets.
            If oBearing = Value Then
                Exit Property
            End If

            oBearing = Value

            If Not oReceiver Is Nothing Then
                For Each q As Satellite In oReceiver.Satellites
                    CalculateSatellite(q)
                Next
            End If

            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' Returns/sets the bearing to the next destination point (if any) when the RotationMode property is set to RotateControlToBearing.
    ''' </summary>
    <Description("Returns/sets the bearing to the next destination point (if any) when the RotationMode property is set to RotateControlToBearing."), _
     DefaultValue(GetType(Double), "0"), Category("Appearance")> _
    Public Property DestinationBearing() As Double
        Get
            Return oDestinationBearing
        End Get
        Set(ByVal Value As Double)

            ' Only the arrow angle computed inside OnPaint uses this value, so a repaint is enough
            ' and no offsets are recalculated.
            If oDestinationBearing = Value Then
                Exit Property
            End If

            oDestinationBearing = Value
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' Returns/sets if compass indicators are displayed.
    ''' </summary>
    ''' <remarks>
    ''' The compass is displayed on the horizon by default.  This allows the user to orient the current satellite direction to their own.
    ''' </remarks>
    <Description("Returns/sets if compass indicators are displayed."), DefaultValue(True), Category("Appearance")> _
    Public Property IsCompassVisible() As Boolean
        Get
            Return bIsCompassVisible
        End Get
        Set(ByVal Value As Boolean)

            If bIsCompassVisible = Value Then
                Exit Property
            End If

            bIsCompassVisible = Value
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' Returns/sets if satellite Prc numbers are displayed below each satellite icon.
    ''' </summary>
    <Description("Returns/sets if satellite Prc numbers are displayed below each satellite icon."), DefaultValue(True), _
     Category("Appearance")> _
    Public Property IsSatellitePrcVisible() As Boolean
        Get
            Return bIsSatellitePrcVisible
        End Get
        Set(ByVal Value As Boolean)

            If bIsSatellitePrcVisible = Value Then
                Exit Property
            End If

            bIsSatellitePrcVisible = Value
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The fill color of a satellite which has no signal.
    ''' </summary>
    <Description("The fill color of a satellite which has no signal."), DefaultValue(GetType(Color), "200, 128, 128, 128"), Category("Appearance")> _
    Public Property NoSignalFillColor() As Color
        Get
            Return oNoSignalFillColor
        End Get
        Set(ByVal Value As Color)

            If oNoSignalFillColor.Equals(Value) Then
                Exit Property
            End If

            oNoSignalFillColor = Value
            ' OnPaint fills no-signal icons with oNoSignalBrush rather than reading the colour, so
            ' the brush is rebuilt here.
            oNoSignalBrush = New SolidBrush(oNoSignalFillColor)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' ForeColor property is hidden
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
            oCompassColor = Value
            oPrcColor = Value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The color around a satellite which has no signal.
    ''' </summary>
    <Description("The color around a satellite which has no signal."), DefaultValue(GetType(Color), "200, 0, 0, 0"), Category("Appearance")> _
    Public Property NoSignalOutlineColor() As Color
        Get
            Return oNoSignalOutlineColor
        End Get
        Set(ByVal Value As Color)

            If oNoSignalOutlineColor.Equals(Value) Then
                Exit Property
            End If

            oNoSignalOutlineColor = Value
            oNoSignalOutlinePen = New Pen(oNoSignalOutlineColor, 1)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The color used when drawing the arrow which indicates the current direction of travel.
    ''' </summary>
    <Description("The color used when drawing the arrow which indicates the current direction of travel."), _
     DefaultValue(GetType(Color), "64, 0, 0, 64"), Category("Appearance")> _
    Public Property BearingArrowColor() As Color
        Get
            Return oBearingArrowColor
        End Get
        Set(ByVal Value As Color)

            If oBearingArrowColor.Equals(Value) Then
                Exit Property
            End If

            oBearingArrowColor = Value
            ' The 3-pixel width is kept when the pen is rebuilt, matching the initial
            ' oBearingArrowPen.
            oBearingArrowPen = New Pen(oBearingArrowColor, 3)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The color used to draw a line straight up from the center of the control when the RotationMode is set to RotateControlToBearing.  This line is otherwise invisible.
    ''' </summary>
    <Description("The color used to draw a line straight up from the center of the control when the RotationMode is set to RotateControlToBearing.  This line is otherwise invisible."), _
     DefaultValue(GetType(Color), "200, 128, 0, 0"), Category("Appearance")> _
    Public Property BearingLineColor() As Color
        Get
            Return oBearingLineColor
        End Get
        Set(ByVal Value As Color)

            If oBearingLineColor.Equals(Value) Then
                Exit Property
            End If

            oBearingLineColor = Value
            ' OnPaint uses this pen only in RotateControlToBearing, drawing from the centre
            ' straight up to y = 0, which is where the travel direction lies in that mode.
            oBearingLinePen = New Pen(oBearingLineColor, 1)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The color used to draw the horizon and directional spokes.
    ''' </summary>
    ''' <remarks>
    ''' The outline and spokes represents the horizon in this control.  When rotated to a bearing, the spokes also roughly indicate cardinal directions.
    ''' </remarks>
    <Description("The color used to draw the horizon and directional spokes."), DefaultValue(GetType(Color), "128, 0, 0, 0"), _
     Category("Appearance")> _
    Public Property CompassOutlineColor() As Color
        Get
            Return oCompassOutlineColor
        End Get
        Set(ByVal Value As Color)

            If oCompassOutlineColor.Equals(Value) Then
                Exit Property
            End If

            oCompassOutlineColor = Value
            ' A pen built without a width is 1 pixel wide. This one pen draws both ellipses and
            ' all four spokes.
            oCompassOutlinePen = New Pen(oCompassOutlineColor)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The color used to draw compass direction text.
    ''' </summary>
    <Description("The color used to draw compass direction text."), DefaultValue(GetType(Color), "200, 0, 0, 0"), Category("Appearance")> _
    Public Property CompassColor() As Color
        Get
            Return oCompassColor
        End Get
        Set(ByVal Value As Color)

            If oCompassColor.Equals(Value) Then
                Exit Property
            End If

            oCompassColor = Value
            ' The brush is built from the CompassColor getter, which returns the value stored on
            ' the line above.
            oCompassBrush = New SolidBrush(CompassColor)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The color used to draw Pseudo-Random Code (Prc) numbers below each satellite icon.
    ''' </summary>
    <Description("The color used to draw Pseudo-Random Code (Prc) numbers below each satellite icon."), DefaultValue(GetType(Color), "200, 0, 0, 0"), _
     Category("Appearance")> _
    Public Property PrcColor() As Color
        Get
            Return oPrcColor
        End Get
        Set(ByVal Value As Color)

            If oPrcColor.Equals(Value) Then
                Exit Property
            End If

            oPrcColor = Value
            oPrcBrush = New SolidBrush(PrcColor)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The fill color of a satellite which has a weak signal.
    ''' </summary>
    <Description("The fill color of a satellite which has a weak signal."), DefaultValue(GetType(Color), "200, 255, 0, 0"), _
     Category("Appearance")> _
    Public Property PoorSignalFillColor() As Color
        Get
            Return oPoorSignalFillColor
        End Get
        Set(ByVal Value As Color)

            If oPoorSignalFillColor.Equals(Value) Then
                Exit Property
            End If

            oPoorSignalFillColor = Value
            oPoorSignalBrush = New SolidBrush(oPoorSignalFillColor)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The color around a satellite which has a weak signal.
    ''' </summary>
    <Description("The color around a satellite which has a weak signal."), DefaultValue(GetType(Color), "200, 0, 0, 0"), _
     Category("Appearance")> _
    Public Property PoorSignalOutlineColor() As Color
        Get
            Return oPoorSignalOutlineColor
        End Get
        Set(ByVal Value As Color)

            If oPoorSignalOutlineColor.Equals(Value) Then
                Exit Property
            End If

            oPoorSignalOutlineColor = Value
            oPoorSignalOutlinePen = New Pen(oPoorSignalOutlineColor, 1)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The fill color of a satellite which has a decent signal.
    ''' </summary>
    <Description("The fill color of a satellite which has a decent signal."), DefaultValue(GetType(Color), "200, 255, 255, 0"), _
     Category("Appearance")> _
    Public Property ModerateSignalFillColor() As Color
        Get
            Return oModerateSignalFillColor
        End Get
        Set(ByVal Value As Color)

            If oModerateSignalFillColor.Equals(Value) Then
                Exit Property
            End If

            oModerateSignalFillColor = Value
            oModerateSignalBrush = New SolidBrush(oModerateSignalFillColor)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The color around a satellite which has a moderate signal.
    ''' </summary>
    <Description("The color around a satellite which has a moderate signal."), DefaultValue(GetType(Color), "200, 0, 0, 0"), _
     Category("Appearance")> _
    Public Property ModerateSignalOutlineColor() As Color
        Get
            Return oModerateSignalOutlineColor
        End Get
        Set(ByVal Value As Color)

            If oModerateSignalOutlineColor.Equals(Value) Then
                Exit Property
            End If

            oModerateSignalOutlineColor = Value
            oModerateSignalOutlinePen = New Pen(oModerateSignalOutlineColor, 1)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The fill color of a satellite which has a strong signal.
    ''' </summary>
    <Description("The fill color of a satellite which has a strong signal."), DefaultValue(GetType(Color), "200, 0, 255, 0"), _
     Category("Appearance")> _
    Public Property GoodSignalFillColor() As Color
        Get
            Return oGoodSignalFillColor
        End Get
        Set(ByVal Value As Color)

            If oGoodSignalFillColor.Equals(Value) Then
                Exit Property
            End If

            oGoodSignalFillColor = Value
            oGoodSignalBrush = New SolidBrush(oGoodSignalFillColor)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The color around a satellite which has a good signal.
    ''' </summary>
    <Description("The color around a satellite which has a good signal."), DefaultValue(GetType(Color), "200, 0, 0, 0"), _
     Category("Appearance")> _
    Public Property GoodSignalOutlineColor() As Color
        Get
            Return oGoodSignalOutlineColor
        End Get
        Set(ByVal Value As Color)

            If oGoodSignalOutlineColor.Equals(Value) Then
                Exit Property
            End If

            oGoodSignalOutlineColor = Value
            oGoodSignalOutlinePen = New Pen(oGoodSignalOutlineColor, 1)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The color used to draw the line from a satellite to the center if the satellite is involved in a fix solution.
    ''' </summary>
    <Description("The color used to draw the line from a satellite to the center if the satellite is involved in a fix solution."), _
     DefaultValue(GetType(Color), "200, 0, 255, 0"), Category("Appearance")> _
    Public Property FixLineColor() As Color
        Get
            Return oFixLineColor
        End Get
        Set(ByVal Value As Color)

            If oFixLineColor.Equals(Value) Then
                Exit Property
            End If

            oFixLineColor = Value
            ' The rebuilt pen keeps the 5-pixel width. Fix lines are painted before the satellite
            ' icons, so the icons cover their outer ends.
            oFixLinePen = New Pen(oFixLineColor, 5)
            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' The receiver that contains information to display
    ''' </summary>
    <Browsable(False)> _
     Public Property Receiver() As Receiver
        Get
            Return oReceiver
        End Get
        Set(ByVal Value As Receiver)
            ' Assigning a WithEvents field moves the Handles subscriptions from the previous
            ' receiver to the new one. Assigning Nothing detaches them and leaves only the
            ' compass drawn. The centre setters skip an unchanged size, so the new receiver's
            ' satellites are calculated here.
            oReceiver = Value
            SatelliteViewer_Resize(Nothing, Nothing)
            If Not oReceiver Is Nothing Then
                For Each q As Satellite In oReceiver.Satellites
                    CalculateSatellite(q)
                Next
            End If
        End Set
    End Property

    Private Sub SatelliteViewer_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        Try

            ' Assigning through CenterX and CenterY rather than to the fields is what triggers
            ' satellite recalculation. The sender and e arguments are never read, which lets the
            ' constructor and the Receiver setter call this with Nothing. Width 150 gives
            ' QuarterWidth 38 (37.5 rounds to even), HalfWidth 74 and a centre of 75.
            QuarterWidth = Convert.ToInt32(Width / 4)
            HalfWidth = Convert.ToInt32((Width / 2) - 1)
            QuarterHeight = Convert.ToInt32(Height / 4)
            HalfHeight = Convert.ToInt32((Height / 2) - 1)

            CenterX = (Width / 2)
            CenterY = (Height / 2)

        Catch ex As Exception

            ' Any failure is rethrown as a new Exception, with the original kept as
            ' InnerException.
            Throw New Exception("Unable to resize: ", ex)

        End Try

    End Sub

    Private Sub DrawCenteredText(ByVal g As Graphics, ByVal text As String, ByVal font As Font, ByVal Brush As Brush, ByVal CenterX As Double, ByVal CenterY As Double)

        With g

            ' The measured text is centred on the given point and then clamped inside the client
            ' area. Example: text 20 pixels wide centred at x = 4 starts at -6, which is clamped
            ' to 0. The right-edge test runs second, so for text wider than the control it wins
            ' and x becomes negative.
            Dim sz As SizeF = .MeasureString(text, font), x As Double = (CenterX - (sz.Width / 2)), y As Double = (CenterY - (sz.Height / 2))

            If x < 0 Then x = 0
            If x + sz.Width > Me.Width Then x = Me.Width - sz.Width
            If y < 0 Then y = 0
            If y + sz.Height > Me.Height Then y = Me.Height - sz.Height

            .DrawString(text, font, Brush, CSng(x), CSng(y))

        End With

    End Sub

    ''' <summary>
    ''' OnPaint calls this last, with the same PaintEventArgs, so an override draws on top of the
    ''' satellites. It is not reached while no Receiver is attached, because OnPaint returns first.
    ''' An exception thrown by an override is wrapped like any other paint failure.
    ''' </summary>
    Public Overridable Sub OnPaintAdornments(ByVal pe As PaintEventArgs)

    End Sub

    ''' <summary>
    ''' Renders the contents
    ''' </summary>
    ''' <param name="e">Provides data for the System.Windows.Forms.Control.Paint event. </param>
    <EditorBrowsable(EditorBrowsableState.Advanced)> _
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        Try

            Dim rotate As Double, xLine, yLine, dirX, dirY As Single, yRotate As Double

            With e.Graphics

                Select Case RotationMode
                    Case RotationMode.RotateBearingArrow
                        ' yRotate is the screen angle of north. A point at compass angle a is
                        ' drawn at the centre plus (sin(yRotate - a) * rx, cos(yRotate - a) * ry).
                        ' With yRotate 180, a = 0 lands at (0, -ry), the top edge, and a = 90
                        ' lands at (rx, 0), the right edge. Adding the bearing turns the card so
                        ' the travel direction comes to the top; a bearing of 90 puts north on the
                        ' left.
                        yRotate = 180
                    Case RotationMode.RotateControlToBearing
                        yRotate = 180 + oBearing
                End Select

                .SmoothingMode = SmoothingMode.AntiAlias
                .TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

                ' With no background image the surface is cleared to BackColor. Otherwise the
                ' image is stretched over the full control, which takes the place of the clear.
                If BackgroundImage Is Nothing Then
                    .Clear(BackColor)
                Else
                    .DrawImage(BackgroundImage, 0, 0, Width, Height)
                End If

                ' The first ellipse is the horizon, inscribed in the control with one pixel spare
                ' on each axis. The second is the 45-degree elevation ring at half radius.
                .DrawEllipse(oCompassOutlinePen, 0, 0, Width - 1, Height - 1)
                .DrawEllipse(oCompassOutlinePen, QuarterWidth, QuarterHeight, HalfWidth, HalfHeight)

                ' Each spoke joins the horizon points at angles a and a + 180, so it passes
                ' through the centre. Its two labels sit on a radius 5 pixels shorter, and
                ' DrawCenteredText then clamps them inside the control.
                xLine = CSng((Math.Sin((yRotate - 0) * PiRadians)) * pCenterX)
                yLine = CSng((Math.Cos((yRotate - 0) * PiRadians)) * pCenterY)
                dirX = CSng((Math.Sin((yRotate - 180) * PiRadians)) * pCenterX)
                dirY = CSng((Math.Cos((yRotate - 180) * PiRadians)) * pCenterY)

                .DrawLine(oCompassOutlinePen, pCenterX + xLine, pCenterY + yLine, pCenterX + dirX, _
                    pCenterY + dirY)

                ' The labels are optional, but the spokes are drawn either way.
                If IsCompassVisible Then

                    xLine = CSng((Math.Sin((yRotate - 0) * PiRadians)) * (pCenterX - 5))
                    yLine = CSng((Math.Cos((yRotate - 0) * PiRadians)) * (pCenterY - 5))
                    dirX = CSng((Math.Sin((yRotate - 180) * PiRadians)) * (pCenterX - 5))
                    dirY = CSng((Math.Cos((yRotate - 180) * PiRadians)) * (pCenterY - 5))

                    DrawCenteredText(e.Graphics, "N", oCompassFont, oCompassBrush, pCenterX + xLine, pCenterY + yLine)
                    DrawCenteredText(e.Graphics, "S", oCompassFont, oCompassBrush, pCenterX + dirX, pCenterY + dirY)

                End If

                xLine = CSng((Math.Sin((yRotate - 90) * PiRadians)) * pCenterX)
                yLine = CSng((Math.Cos((yRotate - 90) * PiRadians)) * pCenterY)
                dirX = CSng((Math.Sin((yRotate - 270) * PiRadians)) * pCenterX)
                dirY = CSng((Math.Cos((yRotate - 270) * PiRadians)) * pCenterY)

                .DrawLine(oCompassOutlinePen, pCenterX + xLine, pCenterY + yLine, pCenterX + dirX, _
                    pCenterY + dirY)

                If IsCompassVisible Then

                    xLine = CSng((Math.Sin((yRotate - 90) * PiRadians)) * (pCenterX - 5))
                    yLine = CSng((Math.Cos((yRotate - 90) * PiRadians)) * (pCenterY - 5))
                    dirX = CSng((Math.Sin((yRotate - 270) * PiRadians)) * (pCenterX - 5))
                    dirY = CSng((Math.Cos((yRotate - 270) * PiRadians)) * (pCenterY - 5))

                    DrawCenteredText(e.Graphics, "E", oCompassFont, oCompassBrush, pCenterX + xLine, pCenterY + yLine)
                    DrawCenteredText(e.Graphics, "W", oCompassFont, oCompassBrush, pCenterX + dirX, pCenterY + dirY)

                End If

                xLine = CSng((Math.Sin((yRotate - 45) * PiRadians)) * pCenterX)
                yLine = CSng((Math.Cos((yRotate - 45) * PiRadians)) * pCenterY)
                dirX = CSng((Math.Sin((yRotate - 225) * PiRadians)) * pCenterX)
                dirY = CSng((Math.Cos((yRotate - 225) * PiRadians)) * pCenterY)

                .DrawLine(oCompassOutlinePen, pCenterX + xLine, pCenterY + yLine, pCenterX + dirX, _
                    pCenterY + dirY)

                If IsCompassVisible Then

                    xLine = CSng((Math.Sin((yRotate - 45) * PiRadians)) * (pCenterX - 5))
                    yLine = CSng((Math.Cos((yRotate - 45) * PiRadians)) * (pCenterY - 5))
                    dirX = CSng((Math.Sin((yRotate - 225) * PiRadians)) * (pCenterX - 5))
                    dirY = CSng((Math.Cos((yRotate - 225) * PiRadians)) * (pCenterY - 5))

                    DrawCenteredText(e.Graphics, "NE", oCompassFont, oCompassBrush, pCenterX + xLine, pCenterY + yLine)
                    DrawCenteredText(e.Graphics, "SW", oCompassFont, oCompassBrush, pCenterX + dirX, pCenterY + dirY)

                End If

                xLine = CSng((Math.Sin((yRotate - 135) * PiRadians)) * pCenterX)
                yLine = CSng((Math.Cos((yRotate - 135) * PiRadians)) * pCenterY)
                dirX = CSng((Math.Sin((yRotate - 315) * PiRadians)) * pCenterX)
                dirY = CSng((Math.Cos((yRotate - 315) * PiRadians)) * pCenterY)

                .DrawLine(oCompassOutlinePen, pCenterX + xLine, pCenterY + yLine, pCenterX + dirX, _
                    pCenterY + dirY)

                If IsCompassVisible Then

                    xLine = CSng((Math.Sin((yRotate - 135) * PiRadians)) * (pCenterX - 5))
                    yLine = CSng((Math.Cos((yRotate - 135) * PiRadians)) * (pCenterY - 5))
                    dirX = CSng((Math.Sin((yRotate - 315) * PiRadians)) * (pCenterX - 5))
                    dirY = CSng((Math.Cos((yRotate - 315) * PiRadians)) * (pCenterY - 5))

                    DrawCenteredText(e.Graphics, "SE", oCompassFont, oCompassBrush, pCenterX + xLine, _
                        pCenterY + yLine)
                    DrawCenteredText(e.Graphics, "NW", oCompassFont, oCompassBrush, pCenterX + dirX, _
                        pCenterY + dirY)

                End If

                If RotationMode = RotationMode.RotateControlToBearing Then
                    .DrawLine(oBearingLinePen, pCenterX, pCenterY, pCenterX, 0)
                End If

                ' Without a receiver, painting ends here, so no arrow, satellites or
                ' OnPaintAdornments call follow.
                If oReceiver Is Nothing Then Exit Sub

                Select Case RotationMode
                    Case RotationMode.RotateBearingArrow
                        ' In RotateBearingArrow, rotate = 180 - bearing, so a bearing of 90 gives
                        ' sin = 1 and cos = 0: an arrow pointing right, east on the north-up
                        ' chart. In RotateControlToBearing, rotate = 180 + bearing - destination,
                        ' so the arrow shows the destination relative to the travel direction at
                        ' the top. A destination equal to the bearing points straight up.
                        rotate = yRotate - oBearing
                    Case RotationMode.RotateControlToBearing
                        rotate = yRotate - oDestinationBearing
                End Select

                ' The shaft tip lies 10 pixels inside the horizon. The two head strokes run from
                ' the tip to points 3 degrees on either side, 20 pixels inside, so on a 200-pixel
                ' control the head spans radius 80 to 90.
                xLine = CSng((Math.Sin(rotate * PiRadians)) * (pCenterX - 10))
                yLine = CSng((Math.Cos(rotate * PiRadians)) * (pCenterY - 10))

                .DrawLine(oBearingArrowPen, pCenterX, pCenterY, pCenterX + xLine, pCenterY + yLine)

                dirX = CSng((Math.Sin((rotate - 3) * PiRadians)) * (pCenterX - 20))
                dirY = CSng((Math.Cos((rotate - 3) * PiRadians)) * (pCenterY - 20))
                .DrawLine(oBearingArrowPen, pCenterX + xLine, pCenterY + yLine, pCenterX + dirX, _
                    pCenterY + dirY)

                dirX = CSng((Math.Sin((rotate + 3) * PiRadians)) * (pCenterX - 20))
                dirY = CSng((Math.Cos((rotate + 3) * PiRadians)) * (pCenterY - 20))
                .DrawLine(oBearingArrowPen, pCenterX + xLine, pCenterY + yLine, pCenterX + dirX, _
                    pCenterY + dirY)

                ' While the receiver reports it is waiting for a position, this text is drawn at
                ' the centre over the arrow. Satellites are still drawn afterwards.
                If oReceiver.IsWaitingForPosition Then
                    DrawCenteredText(e.Graphics, "Acquiring, please wait...", oCompassFont, oCompassBrush, _
                        pCenterX, pCenterY)
                End If

                ' Fix lines are drawn in a separate first pass so that every icon from the second
                ' pass covers them. Only satellites with positive azimuth and elevation that also
                ' report IsFixObtained get a line from their cached offset to the centre.
                For Each q As Satellite In Receiver.Satellites

                    Dim i As Int32 = q.Index

                    If (q.Azimuth.DecimalDegrees > 0 And q.Elevation > 0) AndAlso q.IsFixObtained Then
                        .DrawLine(oFixLinePen, pCenterX + SatelliteX(i), pCenterY + SatelliteY(i), _
                            pCenterX, pCenterY)
                    End If

                Next

                For Each q As Satellite In oReceiver.Satellites

                    Dim i As Int32 = q.Index
                    ' The position comes from the cache, so it is only as current as the last
                    ' CalculateSatellite call for this Index.
                    Dim x As Single = pCenterX + SatelliteX(i), y As Single = pCenterY + SatelliteY(i)

                    ' A satellite whose azimuth or elevation is zero or below is skipped entirely,
                    ' icon and Prc label alike.
                    If (q.Azimuth.DecimalDegrees > 0 And q.Elevation > 0) Then

                        Dim oBrush As Brush, oPen As Pen

                        Select Case q.SignalToNoiseRatio.Rating
                            Case SignalToNoiseRatioRating.NoSignal
                                oBrush = oNoSignalBrush
                                oPen = oNoSignalOutlinePen
                            Case SignalToNoiseRatioRating.Poor
                                oBrush = oPoorSignalBrush
                                oPen = oPoorSignalOutlinePen
                            Case SignalToNoiseRatioRating.Moderate
                                oBrush = oModerateSignalBrush
                                oPen = oModerateSignalOutlinePen
                            Case SignalToNoiseRatioRating.Good
                                oBrush = oGoodSignalBrush
                                oPen = oGoodSignalOutlinePen
                        End Select

                        ' The icon is drawn around (x, y): a 10x10 body circle, plus two 5x16
                        ' panels covering x-10 to x-5 and x+5 to x+10, from y-8 to y+8. Fills come
                        ' before outlines so the outlines stay visible. The Prc label is centred
                        ' 16 pixels below, just under the panels.
                        .FillEllipse(oBrush, x - 5, y - 5, 10, 10)
                        .FillRectangle(oBrush, x - 10, y - 8, 5, 16)
                        .FillRectangle(oBrush, x + 5, y - 8, 5, 16)

                        .DrawEllipse(oPen, x - 5, y - 5, 10, 10)
                        .DrawRectangle(oPen, x - 10, y - 8, 5, 16)
                        .DrawRectangle(oPen, x + 5, y - 8, 5, 16)

                        If IsSatellitePrcVisible Then DrawCenteredText(e.Graphics, q.Prc.ToString, oPrcFont, oPrcBrush, x, y + 16)

                    End If

                Next

                OnPaintAdornments(e)

            End With

        Catch ex As Exception

            ' Any drawing failure, including one from an OnPaintAdornments override, is rethrown
            ' with the original as InnerException.
            Throw New Exception("Unable to render control: ", ex)

        End Try

    End Sub

    ''' <summary>
    ''' These changes alter only appearance, so a repaint is enough and no offsets are recalculated.
    ''' FontChanged repaints even though the compass and Prc fonts keep their captured objects.
    ''' </summary>
    Private Sub SatelliteViewer_NeedRedraw(ByVal sender As Object, ByVal e As EventArgs) Handles oReceiver.Acquiring, Me.FontChanged, Me.BackColorChanged, Me.BackgroundImageChanged
        Invalidate()
    End Sub

    ''' <summary>
    ''' Converts a satellite's azimuth and elevation into a pixel offset from the centre. The radius
    ''' is the zenith distance, 90 - elevation, scaled so that 90 degrees reaches the horizon. The
    ''' angle 180 - azimuth gives X = sin(azimuth) * r and Y = -cos(azimuth) * r. Example: a 200x200
    ''' control, azimuth 90, elevation 30 gives X = 1 * 60 * 100/90, about 66.7, and Y = 0, to the
    ''' right of the centre.
    ''' </summary>
    Private Sub CalculateSatellite(ByVal Satellite As Satellite)

        With Satellite
            Dim rotatePosition As Double
            Select Case RotationMode
                Case RotationMode.RotateBearingArrow
                    rotatePosition = (180 - .Azimuth.DecimalDegrees) * PiRadians
                Case RotationMode.RotateControlToBearing
                    rotatePosition = (180 + oBearing - .Azimuth.DecimalDegrees) * PiRadians
            End Select
            Dim rotateElevation As Double = 90 - .Elevation
            SatelliteX(.Index) = CSng((Math.Sin(rotatePosition)) * rotateElevation * (CenterX / 90))
            SatelliteY(.Index) = CSng((Math.Cos(rotatePosition)) * rotateElevation * (CenterY / 90))
        End With

    End Sub

    ''' <summary>
    ''' Only position changes move an icon, so this handler recomputes that one satellite's offset
    ''' before repainting.
    ''' </summary>
    Private Sub oReceiver_SatelliteAzimuthChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) _
        Handles oReceiver.SatelliteElevationChanged, oReceiver.SatelliteAzimuthChanged

        CalculateSatellite(e.Satellite)
        Invalidate()

    End Sub

    ''' <summary>
    ''' Rating, Prc and fix state are read directly while painting, so a repaint alone shows them.
    ''' </summary>
    Private Sub oReceiver_SatelliteChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles _
        oReceiver.SatelliteSignalToNoiseRatioChanged, oReceiver.SatellitePrcChanged, oReceiver.SatelliteFixObtained, oReceiver.SatelliteFixLost

        Invalidate()

    End Sub

    Private Sub oReceiver_BearingChanged(ByVal sender As Object, ByVal e As AzimuthEventArgs) Handles oReceiver.BearingChanged

        ' Routed through the Bearing property, which returns early on an unchanged value and
        ' otherwise recalculates offsets and invalidates. The Invalidate below requests a repaint
        ' even when the bearing did not change.
        Bearing = e.Azimuth.DecimalDegrees
        Invalidate()

    End Sub

#Region "Licensing"
    ''' <summary>
    ''' Holds the licence returned by LicenseManager.Validate in the constructor.
    ''' </summary>
    Private pLicense As License = Nothing
#End Region

End Class

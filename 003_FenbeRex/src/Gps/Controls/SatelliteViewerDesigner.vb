' Adds design-time support to the satellite viewer control: five menu verbs that change its
' bearing or apply a color and font preset, and a painted preview of seven fixed demo satellites
' and a bearing arrow drawn over the control. Initialize must run first, because it fills the demo
' collection, registers the verbs and stores the typed control reference that every other method
' reads. Verb handlers write through SetProperty rather than assigning members directly.
' OnPaintAdornments reads the viewer's current colors and bearing on each paint, so a preset or
' rotation shows up on the next repaint.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Globalization

Namespace FenbeRex.Gps.Controls
    ''' <summary>
    ''' Designer attached to the satellite viewer control; it only reads from the control directly
    ''' and routes every write through property descriptors.
    ''' </summary>
    Friend Class SatelliteViewerDesigner
        Inherits ControlDesigner

        ''' <summary>
        ''' The verb collection is created here, before Initialize fills it, so Verbs never returns
        ''' Nothing even if queried early.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            pCommands = New DesignerVerbCollection
        End Sub
        ''' <summary>
        ''' Order matters: the base call attaches the component, and the cast at the end throws
        ''' InvalidCastException if the component is not a SatelliteViewer, leaving later methods
        ''' without a viewer reference.
        ''' </summary>
        Public Overrides Sub Initialize(ByVal Component As System.ComponentModel.IComponent)
            MyBase.Initialize(Component)

            'Add Demo Satellites
            With pDemoSatellites
                ' The collection has no keys, so each call to Initialize appends the same seven
                ' instances again.
                .Add(Satellite1)
                .Add(Satellite2)
                .Add(Satellite3)
                .Add(Satellite4)
                .Add(Satellite5)
                .Add(Satellite6)
                .Add(Satellite7)
            End With

            'Add Available Design Time Commands
            With pCommands
                ' Each verb is bound to a private handler below; its text is the label shown in
                ' the designer's verb list.
                .Add(New DesignerVerb("Reset Bearing Rotation", AddressOf OnResetBearingRotation))
                .Add(New DesignerVerb("Rotate Bearing Clockwise", AddressOf OnRotateBearingClockwise))
                .Add(New DesignerVerb("Rotate Bearing Counterclockwise", AddressOf OnRotateBearingCounterClockwise))

                ' Presets overwrite the same sixteen appearance properties, so applying one fully
                ' replaces the other.
                .Add(New DesignerVerb("Use Default Preset", AddressOf OnUseDefaultPreset))
                .Add(New DesignerVerb("Use Military Preset", AddressOf OnUseMilitaryPreset))
            End With

            pSatelliteViewer = DirectCast(Component, SatelliteViewer)
        End Sub

        Public Overrides ReadOnly Property Verbs() As System.ComponentModel.Design.DesignerVerbCollection
            Get
                Return pCommands
            End Get
        End Property

        Private Sub SetProperty(ByVal PropertyName As String, ByVal NewValue As Object)
            ' Goes through the PropertyDescriptor of the designed control rather than setting the
            ' member directly, so the design environment is told of the change. The lookup ignores
            ' case, and the name must match a public property of the control.
            TypeDescriptor.GetProperties(Control.GetType).Find(PropertyName, True).SetValue(Control, NewValue)
            Return
        End Sub
        Private Sub OnResetBearingRotation(ByVal sender As Object, ByVal e As EventArgs)
            SetProperty("Bearing", 0)
            Return
        End Sub
        ''' <summary>
        ''' Adds 10 degrees with no wrapping here, so a bearing of 355 is passed on as 365; any
        ''' normalizing is left to the property itself.
        ''' </summary>
        Private Sub OnRotateBearingClockwise(ByVal sender As Object, ByVal e As EventArgs)
            SetProperty("Bearing", pSatelliteViewer.Bearing + 10)
            Return
        End Sub
        ''' <summary>
        ''' Subtracts 10 degrees, so a bearing of 5 is passed on as -5 without wrapping.
        ''' </summary>
        Private Sub OnRotateBearingCounterClockwise(ByVal sender As Object, ByVal e As EventArgs)
            SetProperty("Bearing", pSatelliteViewer.Bearing - 10)
            Return
        End Sub
        Private Sub OnUseDefaultPreset(ByVal sender As Object, ByVal e As EventArgs)

            With pSatelliteViewer
                ' Layout is suspended so the sixteen property writes below are batched, and
                ' ResumeLayout at the end applies them together.
                .SuspendLayout()

                SetProperty("BackColor", SystemColors.Control)
                SetProperty("BearingArrowColor", Color.FromArgb(64, 0, 0, 64))
                SetProperty("BearingLineColor", Color.FromArgb(200, 128, 0, 0))
                SetProperty("CompassColor", Color.FromArgb(200, 0, 0, 0))
                ' Both fonts are taken from the viewer's own Font, so this preset follows whatever
                ' Font the control currently has.
                SetProperty("CompassFont", .Font)
                SetProperty("CompassOutlineColor", Color.FromArgb(128, 0, 0, 0))
                SetProperty("FixLineColor", Color.FromArgb(200, 0, 255, 0))
                SetProperty("GoodSignalFillColor", Color.FromArgb(200, 0, 255, 0))
                SetProperty("GoodSignalOutlineColor", Color.FromArgb(200, 0, 0, 0))
                SetProperty("ModerateSignalFillColor", Color.FromArgb(200, 255, 255, 0))
                SetProperty("ModerateSignalOutlineColor", Color.FromArgb(200, 0, 0, 0))
                SetProperty("NoSignalFillColor", Color.FromArgb(200, 128, 128, 128))
                SetProperty("NoSignalOutlineColor", Color.FromArgb(200, 0, 0, 0))
                SetProperty("PoorSignalFillColor", Color.FromArgb(200, 255, 0, 0))
                SetProperty("PoorSignalOutlineColor", Color.FromArgb(200, 0, 0, 0))
                SetProperty("PseudoRandomCodeColor", Color.FromArgb(200, 0, 0, 0))
                SetProperty("PseudoRandomCodeFont", .Font)

                .ResumeLayout()
            End With

            Return
        End Sub
        Private Sub OnUseMilitaryPreset(ByVal sender As Object, ByVal e As EventArgs)

            With pSatelliteViewer
                .SuspendLayout()

                SetProperty("BackColor", Color.Black)
                SetProperty("BearingArrowColor", Color.FromArgb(160, 255, 128, 0))
                SetProperty("BearingLineColor", Color.FromArgb(200, 255, 0, 0))
                SetProperty("CompassColor", Color.FromArgb(230, 192, 255, 192))
                ' Unlike the default preset, this one creates new Font objects for the compass and
                ' code text.
                SetProperty("CompassFont", New Font("Tahoma", 9.75!))
                SetProperty("CompassOutlineColor", Color.FromArgb(200, 0, 255, 0))
                SetProperty("FixLineColor", Color.FromArgb(128, 128, 128, 255))
                SetProperty("GoodSignalFillColor", Color.FromArgb(128, 0, 255, 0))
                SetProperty("GoodSignalOutlineColor", Color.Lime)
                SetProperty("ModerateSignalFillColor", Color.FromArgb(128, 255, 255, 0))
                SetProperty("ModerateSignalOutlineColor", Color.Yellow)
                SetProperty("NoSignalFillColor", Color.FromArgb(128, 128, 128, 128))
                SetProperty("NoSignalOutlineColor", Color.FromArgb(200, 0, 0, 0))
                SetProperty("PoorSignalFillColor", Color.FromArgb(128, 255, 0, 0))
                SetProperty("PoorSignalOutlineColor", Color.Red)
                SetProperty("PseudoRandomCodeColor", Color.FromArgb(200, 192, 255, 192))
                SetProperty("PseudoRandomCodeFont", New Font("Tahoma", 12.0!))

                .ResumeLayout()
            End With

            Return
        End Sub

        ''' <summary>
        ''' Paints the preview in two passes: fix lines first, then the satellite symbols, so the
        ''' symbols sit on top of the lines. Angles are measured so that 0 degrees points down the
        ''' screen. The 180 offset below flips that so north is at the top.
        ''' </summary>
        Protected Overrides Sub OnPaintAdornments(ByVal pe As PaintEventArgs)
            With pe.Graphics

                Dim CenterX As Single = pSatelliteViewer.Width / 2
                Dim CenterY As Single = pSatelliteViewer.Height / 2
                Dim FixPen As New Pen(pSatelliteViewer.FixLineColor, 5)
                Dim BearingPen As New Pen(pSatelliteViewer.BearingArrowColor, 3)
                Dim DegreeToRadians As Single = 3.1415926 / 180
                Dim Bearing As Single
                ' Any other Orientation value leaves Bearing at 0, which turns the whole drawing
                ' upside down.
                Select Case pSatelliteViewer.Orientation
                    Case OrientationMode.NorthUp
                        Bearing = 180
                    Case OrientationMode.BearingUp
                        Bearing = CSng((180 + pSatelliteViewer.Bearing))
                End Select

                Dim LineAngle As Single

                Dim Satellite As DesignerSatellite
                Dim Index As Integer
                Dim SatelliteAzimuthLine As Single
                Dim ElevationAngle As Single
                Dim SatelliteXAngle As Single
                Dim SatelliteYAngle As Single
                Dim SatelliteCenterX As Single
                Dim SatelliteCenterY As Single
                Dim SatelliteBrush As Brush
                Dim SatellitePen As Pen
                Dim SatelliteDiameterY As Integer
                Dim SatelliteDiameterX As Integer
                Dim SatelliteSignalStrengthWidth As Integer
                Dim PRC As Integer

                Dim g As Graphics

                ' Anti-aliasing is set on the shared Graphics once, so every line, shape and
                ' string drawn below uses it.
                .SmoothingMode = SmoothingMode.AntiAlias
                .TextRenderingHint = TextRenderingHint.AntiAlias
                'Assign Delta angle between True North and Actual Bearing
                LineAngle = Bearing - pSatelliteViewer.Bearing

                'Calculate Deltas
                g = pe.Graphics
                ' Worked example with Orientation NorthUp on a 200 by 200 control: a bearing of 0
                ' gives LineAngle 180, so DeltaX is 0 and DeltaY is -90, and the arrow points
                ' straight up. A bearing of 90 gives LineAngle 90, so DeltaX is 90, pointing
                ' right. In BearingUp mode LineAngle is always 180, so the arrow stays vertical
                ' while the satellites rotate.
                Dim DeltaX As Single = CSng((Math.Sin(LineAngle * DegreeToRadians) * (CenterX - 10)))
                Dim DeltaY As Single = CSng((Math.Cos(LineAngle * DegreeToRadians) * (CenterY - 10)))

                'Draw Arrows
                g.DrawLine(BearingPen, CenterX, CenterY, CenterX + DeltaX, CenterY + DeltaY)
                ' The two arrowhead strokes run from the tip back to points 3 degrees to either
                ' side, on a radius 10 pixels shorter than the shaft.
                Dim ArrowX As Single = CSng((Math.Sin(((LineAngle - 3) * DegreeToRadians)) * (CenterX - 20)))
                Dim ArrowY As Single = CSng((Math.Cos(((LineAngle - 3) * DegreeToRadians)) * (CenterY - 20)))
                g.DrawLine(BearingPen, CenterX + DeltaX, CenterY + DeltaY, CenterX + ArrowX, CenterY + ArrowY)
                ArrowX = CSng((Math.Sin(((LineAngle + 3) * DegreeToRadians)) * (CenterX - 20)))
                ArrowY = CSng((Math.Cos(((LineAngle + 3) * DegreeToRadians)) * (CenterY - 20)))
                g.DrawLine(BearingPen, CenterX + DeltaX, CenterY + DeltaY, CenterX + ArrowX, CenterY + ArrowY)

                'Paint Satellites
                For Each Satellite In pDemoSatellites
                    'Check for invalid data - sanity check
                    With Satellite
                        Index = .Index
                        ' Sky plot projection: the distance from the center is proportional to 90
                        ' minus the elevation, scaled separately by half the width and half the
                        ' height, so an elevation of 90 sits at the center and 0 sits at the edge
                        ' of the ellipse.
                        SatelliteAzimuthLine = (Bearing - .Azimuth) * DegreeToRadians
                        ElevationAngle = 90 - .Elevation
                        ' For example, with a 200 by 200 control in NorthUp mode, elevation 45
                        ' gives a radius of 45 * 100 / 90 = 50. Azimuth 90 then lands 50 pixels
                        ' right of center, and azimuth 0 lands 50 pixels above it.
                        SatelliteXAngle = CSng((Math.Sin(SatelliteAzimuthLine) * ElevationAngle * (CenterX / 90)))
                        SatelliteYAngle = CSng((Math.Cos(SatelliteAzimuthLine) * ElevationAngle * (CenterY / 90)))
                        ' A satellite with an azimuth or elevation of exactly 0 is treated as
                        ' having no position, so it gets no fix line even if a fix is flagged.
                        If .Azimuth > 0 And .Elevation > 0 AndAlso .IsFixObtained Then
                            g.DrawLine(FixPen, CenterX + SatelliteXAngle, CenterY + SatelliteYAngle, CenterX, CenterY)
                        End If
                    End With
                Next

                For Each Satellite In pDemoSatellites
                    With Satellite
                        ' Uses the same zero test as the fix-line pass, so a satellite that has no
                        ' fix line for lack of position is also not drawn.
                        If .Azimuth > 0 And .Elevation > 0 Then
                            Index = .Index
                            SatelliteAzimuthLine = (Bearing - .Azimuth) * DegreeToRadians
                            ElevationAngle = 90 - .Elevation
                            SatelliteXAngle = CSng((Math.Sin(SatelliteAzimuthLine) * ElevationAngle * (CenterX / 90)))
                            SatelliteYAngle = CSng((Math.Cos(SatelliteAzimuthLine) * ElevationAngle * (CenterY / 90)))
                            SatelliteCenterX = CenterX + SatelliteXAngle
                            SatelliteCenterY = CenterY + SatelliteYAngle

                            ' Excellent and any unlisted rating reuse the Good colors, so only
                            ' four color pairs are ever visible.
                            Select Case .Rating
                                Case SignalToNoiseRatioRating.None
                                    SatelliteBrush = New SolidBrush(pSatelliteViewer.NoSignalFillColor)
                                    SatellitePen = New Pen(pSatelliteViewer.NoSignalOutlineColor, 1)
                                Case SignalToNoiseRatioRating.Poor
                                    SatelliteBrush = New SolidBrush(pSatelliteViewer.PoorSignalFillColor)
                                    SatellitePen = New Pen(pSatelliteViewer.PoorSignalOutlineColor, 1)
                                Case SignalToNoiseRatioRating.Moderate
                                    SatelliteBrush = New SolidBrush(pSatelliteViewer.ModerateSignalFillColor)
                                    SatellitePen = New Pen(pSatelliteViewer.ModerateSignalOutlineColor, 1)
                                Case SignalToNoiseRatioRating.Good
                                    SatelliteBrush = New SolidBrush(pSatelliteViewer.GoodSignalFillColor)
                                    SatellitePen = New Pen(pSatelliteViewer.GoodSignalOutlineColor, 1)
                                Case SignalToNoiseRatioRating.Excellent
                                    SatelliteBrush = New SolidBrush(pSatelliteViewer.GoodSignalFillColor)
                                    SatellitePen = New Pen(pSatelliteViewer.GoodSignalOutlineColor, 1)
                                Case Else
                                    SatelliteBrush = New SolidBrush(pSatelliteViewer.GoodSignalFillColor)
                                    SatellitePen = New Pen(pSatelliteViewer.GoodSignalOutlineColor, 1)
                            End Select

                            ' Sizes scale with the control: each Double result is rounded into an
                            ' Integer. For example, a 200-pixel width gives 200 / 14.8125, about
                            ' 13.5, stored as 14, and 237 / 23.7 gives 10.
                            SatelliteDiameterX = pSatelliteViewer.Width / 14.8125
                            SatelliteDiameterY = pSatelliteViewer.Height / 14.8125
                            ' PRC here is a pixel size, not the satellite's code. The body ellipse
                            ' is SatelliteSignalStrengthWidth wide and PRC high, and both derive
                            ' from Width, so the body stays round while the panels stretch with
                            ' Height.
                            SatelliteSignalStrengthWidth = pSatelliteViewer.Width / 23.7
                            PRC = pSatelliteViewer.Width / 23.7

                            With g
                                'Draw SNR
                                .FillEllipse(SatelliteBrush, SatelliteCenterX - SatelliteSignalStrengthWidth / 2!, SatelliteCenterY - PRC / 2!, CInt(SatelliteSignalStrengthWidth), CInt(PRC))
                                ' Two half-width panels sit on either side of the body, from
                                ' center minus the full width to center minus half, and from
                                ' center plus half to center plus the full width; each is filled
                                ' first and then outlined.
                                .FillRectangle(SatelliteBrush, SatelliteCenterX - SatelliteSignalStrengthWidth, SatelliteCenterY - SatelliteDiameterY / 2!, SatelliteSignalStrengthWidth / 2!, CInt(SatelliteDiameterY))
                                .FillRectangle(SatelliteBrush, SatelliteCenterX + SatelliteSignalStrengthWidth / 2!, SatelliteCenterY - SatelliteDiameterY / 2!, SatelliteSignalStrengthWidth / 2!, CInt(SatelliteDiameterY))
                                .DrawEllipse(SatellitePen, SatelliteCenterX - SatelliteSignalStrengthWidth / 2!, SatelliteCenterY - PRC / 2!, SatelliteSignalStrengthWidth, PRC)
                                .DrawRectangle(SatellitePen, SatelliteCenterX - SatelliteSignalStrengthWidth, SatelliteCenterY - SatelliteDiameterY / 2!, SatelliteSignalStrengthWidth / 2!, SatelliteDiameterY)
                                .DrawRectangle(SatellitePen, SatelliteCenterX + SatelliteSignalStrengthWidth / 2!, SatelliteCenterY - SatelliteDiameterY / 2!, SatelliteSignalStrengthWidth / 2!, SatelliteDiameterY)
                            End With
                            ' The brush and pen are created anew for each satellite in the Select
                            ' above, so they are disposed here before the next iteration.
                            SatelliteBrush.Dispose()
                            SatellitePen.Dispose()

                            'Draw PRC
                            If pSatelliteViewer.IsSatellitePrcVisible Then
                                ' The label is centered one panel height below the symbol center
                                ' and formatted with the invariant culture.
                                DrawCenteredText(pe.Graphics, .PRC.ToString(CultureInfo.InvariantCulture), pSatelliteViewer.PseudoRandomCodeFont, New SolidBrush(pSatelliteViewer.PseudoRandomCodeColor), SatelliteCenterX, SatelliteCenterY + SatelliteDiameterY)
                            End If
                        End If
                    End With
                Next
            End With
            Return
        End Sub
        ''' <summary>
        ''' Centers the text on the given point, then shifts it so it stays inside the viewer's
        ''' bounds.
        ''' </summary>
        Private Sub DrawCenteredText(ByVal g As Graphics, ByVal Text As String, ByVal Font As System.Drawing.Font, ByVal Brush As Brush, ByVal CenterX As Single, ByVal CenterY As Single)
            Dim x As Single
            Dim y As Single
            Dim SizeOfString As SizeF

            With g
                ' The measured size from the same Graphics and Font drives both centering and
                ' clamping.
                SizeOfString = .MeasureString(Text, Font)
                x = CenterX - SizeOfString.Width / 2
                ' The left or top clamp runs before the right or bottom clamp, so text wider than
                ' the control ends up aligned to the right or bottom edge and may start at a
                ' negative coordinate.
                If x < 0 Then x = 0
                ' For example, with a width of 200, text 30 wide centered at 195 starts at 180,
                ' overruns to 210, and is moved back to 170.
                If x + SizeOfString.Width > pSatelliteViewer.Width Then x = pSatelliteViewer.Width - SizeOfString.Width
                y = CenterY - SizeOfString.Height / 2
                If y < 0 Then y = 0
                If y + SizeOfString.Height > pSatelliteViewer.Height Then y = pSatelliteViewer.Height - SizeOfString.Height

                .DrawString(Text, Font, Brush, x, y)
            End With

            Return
        End Sub

        ''' <summary>
        ''' Returned as-is by Verbs and filled only in Initialize.
        ''' </summary>
        Private pCommands As DesignerVerbCollection

        ''' <summary>
        ''' A Visual Basic Collection of the seven demo satellites below, read by both painting
        ''' passes in insertion order.
        ''' </summary>
        Private pDemoSatellites As Collection = New Microsoft.VisualBasic.Collection
        Private pSatelliteViewer As SatelliteViewer
        ''' <summary>
        ''' Fixed demo data built with the designer instance; the three satellites with False as the
        ''' last argument are the ones that never get a fix line.
        ''' </summary>
        Private Satellite1 As New DesignerSatellite(0, 6, 61, 310.0!, 30, True)
        Private Satellite2 As New DesignerSatellite(1, 17, 60, 38.0!, 0, False)
        Private Satellite3 As New DesignerSatellite(2, 10, 60, 58.0!, 3, True)
        Private Satellite4 As New DesignerSatellite(3, 30, 40, 230.0!, 0, False)
        Private Satellite5 As New DesignerSatellite(4, 29, 23, 128.0!, 40, True)
        Private Satellite6 As New DesignerSatellite(5, 5, 19, 192.0!, 0, False)
        Private Satellite7 As New DesignerSatellite(6, 26, 14, 146.0!, 35, True)
    End Class
End Namespace

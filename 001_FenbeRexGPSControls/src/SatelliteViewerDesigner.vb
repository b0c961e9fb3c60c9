Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.ComponentModel.Design

''' <summary>
''' Design-time designer for SatelliteViewer. It adds designer verbs that change the bearing and
''' apply whole colour presets. It also paints the bearing arrow and seven sample satellites as
''' adornments, so the control shows a populated sky on the form without a receiver.
''' </summary>
Friend Class SatelliteViewerDesigner
    Inherits ControlDesigner

    ''' <summary>
    ''' Set in Initialize. OnPaintAdornments and the verb handlers read the control's current sizes,
    ''' colours, fonts and modes through it.
    ''' </summary>
    Private pSatelliteViewer As SatelliteViewer
    ''' <summary>
    ''' Holds the seven sample satellites in the order they are added in Initialize; both painting
    ''' passes walk it in that order.
    ''' </summary>
    Private pDemoSatellites As New Collection
    ''' <summary>
    ''' Arguments are index, PRC, elevation, azimuth, signal-to-noise ratio and fix flag; elevation
    ''' comes before azimuth. So this satellite sits at 61° up and 310° round, with SNR 30, which
    ''' rates Moderate.
    ''' </summary>
    Private Satellite1 As New DesignerSatellite(0, 6, 61, 310, 30, True)
    Private Satellite2 As New DesignerSatellite(1, 17, 60, 38, 0, False)
    Private Satellite3 As New DesignerSatellite(2, 10, 60, 58, 3, True)
    Private Satellite4 As New DesignerSatellite(3, 30, 40, 230, 0, False)
    Private Satellite5 As New DesignerSatellite(4, 29, 23, 128, 40, True)
    Private Satellite6 As New DesignerSatellite(5, 5, 19, 192, 0, False)
    Private Satellite7 As New DesignerSatellite(6, 26, 14, 146, 35, True)

    ''' <summary>
    ''' Filled once in Initialize and returned by Verbs, so the designer shows the verbs in the
    ''' order they are added.
    ''' </summary>
    Private pCommands As New DesignerVerbCollection

    ''' <summary>
    ''' The base Initialize runs first so the designer is bound to the component before this code
    ''' uses it. The DirectCast throws if the component is not a SatelliteViewer.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal Component As System.ComponentModel.IComponent)
        MyBase.Initialize(Component)
        With pDemoSatellites
            .Add(Satellite1)
            .Add(Satellite2)
            .Add(Satellite3)
            .Add(Satellite4)
            .Add(Satellite5)
            .Add(Satellite6)
            .Add(Satellite7)
        End With
        With pCommands
            .Add(New DesignerVerb("Reset Bearing Rotation", AddressOf OnResetBearingRotation))
            .Add(New DesignerVerb("Rotate Bearing Clockwise", AddressOf OnRotateBearingClockwise))
            .Add(New DesignerVerb("Rotate Bearing Counterclockwise", AddressOf OnRotateBearingCounterClockwise))
            .Add(New DesignerVerb("Use Default Preset", AddressOf OnUseDefaultPreset))
            .Add(New DesignerVerb("Use Military Preset", AddressOf OnUseMilitaryPreset))
        End With

        pSatelliteViewer = DirectCast(Component, SatelliteViewer)
    End Sub

    ''' <summary>
    ''' Returns the same collection on every call, so all five verbs stay available for the life of
    ''' the designer.
    ''' </summary>
    Public Overrides ReadOnly Property Verbs() As System.ComponentModel.Design.DesignerVerbCollection
        Get
            Return pCommands
        End Get
    End Property

    Private Sub SetProperty(ByVal PropertyName As String, ByVal NewValue As Object)
        ' The change goes through the control's property descriptor rather than a direct
        ' assignment, so the designer host is told about it. The name match ignores case; a name
        ' with no matching property finds no descriptor and the call fails.
        TypeDescriptor.GetProperties(Control.GetType).Find(PropertyName, True).SetValue(Control, NewValue)
    End Sub

    Private Sub OnResetViewerRotation(ByVal sender As Object, ByVal e As EventArgs)
        SetProperty("Rotation", 0)
    End Sub

    Private Sub OnResetBearingRotation(ByVal sender As Object, ByVal e As EventArgs)
        SetProperty("Bearing", 0)
    End Sub

    ''' <summary>
    ''' Reads the current Bearing from the control and writes it back 10 degrees higher. Any
    ''' wrapping past 360 is left to the control's Bearing property.
    ''' </summary>
    Private Sub OnRotateBearingClockwise(ByVal sender As Object, ByVal e As EventArgs)
        SetProperty("Bearing", pSatelliteViewer.Bearing + 10)
    End Sub

    Private Sub OnRotateBearingCounterClockwise(ByVal sender As Object, ByVal e As EventArgs)
        SetProperty("Bearing", pSatelliteViewer.Bearing - 10)
    End Sub

    ''' <summary>
    ''' Every value goes through SetProperty, so each change is recorded as a separate property
    ''' change on the control.
    ''' </summary>
    Private Sub OnUseDefaultPreset(ByVal sender As Object, ByVal e As EventArgs)
        With pSatelliteViewer
            SetProperty("BackColor", System.Drawing.SystemColors.Control)
            SetProperty("BearingArrowColor", System.Drawing.Color.FromArgb(64, 0, 0, 64))
            SetProperty("BearingLineColor", System.Drawing.Color.FromArgb(200, 128, 0, 0))
            SetProperty("CompassColor", System.Drawing.Color.FromArgb(200, 0, 0, 0))
            ' The compass and PRC fonts take the control's own Font, so this preset follows
            ' whatever font the form gives the control.
            SetProperty("CompassFont", .Font)
            SetProperty("CompassOutlineColor", System.Drawing.Color.FromArgb(128, 0, 0, 0))
            SetProperty("FixLineColor", System.Drawing.Color.FromArgb(200, 0, 255, 0))
            SetProperty("GoodSignalFillColor", System.Drawing.Color.FromArgb(200, 0, 255, 0))
            SetProperty("GoodSignalOutlineColor", System.Drawing.Color.FromArgb(200, 0, 0, 0))
            SetProperty("ModerateSignalFillColor", System.Drawing.Color.FromArgb(200, 255, 255, 0))
            SetProperty("ModerateSignalOutlineColor", System.Drawing.Color.FromArgb(200, 0, 0, 0))
            SetProperty("NoSignalFillColor", System.Drawing.Color.FromArgb(200, 128, 128, 128))
            SetProperty("NoSignalOutlineColor", System.Drawing.Color.FromArgb(200, 0, 0, 0))
            SetProperty("PoorSignalFillColor", System.Drawing.Color.FromArgb(200, 255, 0, 0))
            SetProperty("PoorSignalOutlineColor", System.Drawing.Color.FromArgb(200, 0, 0, 0))
            SetProperty("PRCColor", System.Drawing.Color.FromArgb(200, 0, 0, 0))
            SetProperty("PRCFont", .Font)
        End With
    End Sub

    ''' <summary>
    ''' Sets the same seventeen properties as the default preset, so switching between the two
    ''' presets fully replaces each other's look.
    ''' </summary>
    Private Sub OnUseMilitaryPreset(ByVal sender As Object, ByVal e As EventArgs)
        With pSatelliteViewer
            SetProperty("BackColor", System.Drawing.Color.Black)
            SetProperty("BearingArrowColor", System.Drawing.Color.FromArgb(160, 255, 128, 0))
            SetProperty("BearingLineColor", System.Drawing.Color.FromArgb(200, 255, 0, 0))
            SetProperty("CompassColor", System.Drawing.Color.FromArgb(230, 192, 255, 192))
            SetProperty("CompassFont", New System.Drawing.Font("Tahoma", 9.75F))
            SetProperty("CompassOutlineColor", System.Drawing.Color.FromArgb(200, 0, 255, 0))
            SetProperty("FixLineColor", System.Drawing.Color.FromArgb(128, 128, 128, 255))
            SetProperty("GoodSignalFillColor", System.Drawing.Color.FromArgb(128, 0, 255, 0))
            SetProperty("GoodSignalOutlineColor", System.Drawing.Color.Lime)
            SetProperty("ModerateSignalFillColor", System.Drawing.Color.FromArgb(128, 255, 255, 0))
            SetProperty("ModerateSignalOutlineColor", System.Drawing.Color.Yellow)
            SetProperty("NoSignalFillColor", System.Drawing.Color.FromArgb(128, 128, 128, 128))
            SetProperty("NoSignalOutlineColor", System.Drawing.Color.FromArgb(200, 0, 0, 0))
            SetProperty("PoorSignalFillColor", System.Drawing.Color.FromArgb(128, 255, 0, 0))
            SetProperty("PoorSignalOutlineColor", System.Drawing.Color.Red)
            SetProperty("PRCColor", System.Drawing.Color.FromArgb(200, 192, 255, 192))
            SetProperty("PRCFont", New System.Drawing.Font("Tahoma", 12))
        End With
    End Sub

    ''' <summary>
    ''' Paints in three layers: the bearing arrow, then a fix line from the centre to each fixed
    ''' satellite, then the satellite icons and labels. Icons therefore cover the ends of the fix
    ''' lines.
    ''' </summary>
    Protected Overrides Sub OnPaintAdornments(ByVal pe As System.Windows.Forms.PaintEventArgs)
        Dim G As System.Drawing.Graphics = pe.Graphics
        Dim Rotation As Double
        Dim ControlCenterX As Single = CSng(pSatelliteViewer.Width / 2)
        Dim ControlCenterY As Single = CSng(pSatelliteViewer.Height / 2)
        Dim FixLinePen As New System.Drawing.Pen(pSatelliteViewer.FixLineColor, 5)
        Dim ArrowPen As New System.Drawing.Pen(pSatelliteViewer.BearingArrowColor, 3)
        Dim DegreesToRadiansFactor As Double = Math.PI / 180
        ' Rotation is the screen angle of north. With 180 and y growing downward, cos(180°) = -1
        ' puts north at the top. In RotateControlToBearing the whole sky turns by the bearing. Any
        ' other mode leaves Rotation at 0.
        Select Case pSatelliteViewer.RotationMode
            Case RotationMode.RotateBearingArrow
                Rotation = 180
            Case RotationMode.RotateControlToBearing
                Rotation = 180 + pSatelliteViewer.Bearing
        End Select
        G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        G.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        ' In RotateControlToBearing this is always 180 - 0 = 180, so the arrow points straight up.
        ' In RotateBearingArrow a bearing of 90 gives 90, and sin 90 = 1, cos 90 = 0 points it
        ' right.
        Dim ArrowRotation As Double = Rotation - pSatelliteViewer.Bearing

        ' The shaft runs from the centre to a tip 10 pixels inside the edge. X and Y use separate
        ' half-sizes, so on a non-square control the arrow follows an ellipse.
        Dim ArrowBaseDx As Single = CSng(Math.Sin(ArrowRotation * DegreesToRadiansFactor) * (ControlCenterX - 10))
        Dim ArrowHeadDx As Single
        Dim ArrowBaseDy As Single = CSng(Math.Cos(ArrowRotation * DegreesToRadiansFactor) * (ControlCenterY - 10))
        Dim ArrowHeadDy As Single
        G.DrawLine(ArrowPen, ControlCenterX, ControlCenterY, ControlCenterX + ArrowBaseDx, ControlCenterY + ArrowBaseDy)
        ' The two head strokes run from the tip to points 3° either side of the shaft, 10 pixels
        ' nearer the centre than the tip. Together they form the arrowhead.
        ArrowHeadDx = CSng(Math.Sin((ArrowRotation - 3) * DegreesToRadiansFactor) * (ControlCenterX - 20))
        ArrowHeadDy = CSng(Math.Cos((ArrowRotation - 3) * DegreesToRadiansFactor) * (ControlCenterY - 20))
        G.DrawLine(ArrowPen, ControlCenterX + ArrowBaseDx, ControlCenterY + ArrowBaseDy, ControlCenterX + ArrowHeadDx, ControlCenterY + ArrowHeadDy)
        ArrowHeadDx = CSng(Math.Sin((ArrowRotation + 3) * DegreesToRadiansFactor) * (ControlCenterX - 20))
        ArrowHeadDy = CSng(Math.Cos((ArrowRotation + 3) * DegreesToRadiansFactor) * (ControlCenterY - 20))
        G.DrawLine(ArrowPen, ControlCenterX + ArrowBaseDx, ControlCenterY + ArrowBaseDy, ControlCenterX + ArrowHeadDx, ControlCenterY + ArrowHeadDy)

        Dim Satellite As DesignerSatellite

        ' First pass, fix lines only. It repeats the position maths of the second pass so that no
        ' icon is drawn under a line.
        For Each Satellite In pDemoSatellites
            Dim SatelliteIndex As Integer = Satellite.Index
            ' Measured from Rotation like the arrow, so with Rotation 180 an azimuth of 90 gives
            ' sin 90 = 1, cos 90 = 0 and places the satellite to the right of the centre.
            Dim SatellitePolarRadians As Double = (Rotation - Satellite.Azimuth) * DegreesToRadiansFactor
            ' Elevation 90 maps to the centre and elevation 0 to the edge. Satellite1 at elevation
            ' 61 has radius 29; on a 200-pixel-wide control that is 29 × 100/90 ≈ 32 pixels. At
            ' azimuth 310, sin(-130°) ≈ -0.77 places it about 25 pixels left of the centre.
            Dim SatellitePolarRadius As Double = 90 - Satellite.Elevation
            Dim SatelliteOffsetX As Single = CSng(Math.Sin(SatellitePolarRadians) * SatellitePolarRadius * (ControlCenterX / 90))
            Dim SatelliteOffsetY As Single = CSng(Math.Cos(SatellitePolarRadians) * SatellitePolarRadius * (ControlCenterY / 90))
            ' Only satellites with both azimuth and elevation above zero are drawn, so an azimuth
            ' of exactly 0 is skipped.
            If Satellite.Azimuth > 0 And Satellite.Elevation > 0 Then
                If Satellite.IsFixObtained Then
                    G.DrawLine(FixLinePen, ControlCenterX + SatelliteOffsetX, ControlCenterY + SatelliteOffsetY, ControlCenterX, ControlCenterY)
                End If
            End If
        Next
        ' Second pass. The fix lines are already drawn, so each icon is painted over the end of
        ' its line.
        For Each Satellite In pDemoSatellites
            Dim SatelliteIndex As Integer = Satellite.Index
            Dim SatellitePolarRadians As Double = (Rotation - Satellite.Azimuth) * DegreesToRadiansFactor
            Dim SatellitePolarRadius As Double = 90 - Satellite.Elevation
            Dim SatelliteOffsetX As Single = CSng(Math.Sin(SatellitePolarRadians) * SatellitePolarRadius * (ControlCenterX / 90))
            Dim SatelliteOffsetY As Single = CSng(Math.Cos(SatellitePolarRadians) * SatellitePolarRadius * (ControlCenterY / 90))
            Dim SatelliteX As Single = ControlCenterX + SatelliteOffsetX
            Dim SatelliteY As Single = ControlCenterY + SatelliteOffsetY
            If Satellite.Azimuth > 0 And Satellite.Elevation > 0 Then
                Dim SatelliteBrush As System.Drawing.Brush
                Dim SatellitePen As System.Drawing.Pen
                ' Rating maps SNR 0 or less to None, 1–15 to Poor, 16–30 to Moderate and above 30
                ' to Good. Each case has its own fill and outline colour on the control.
                Select Case Satellite.Rating
                    Case SignalToNoiseRatioRating.None
                        SatelliteBrush = New System.Drawing.SolidBrush(pSatelliteViewer.NoSignalFillColor)
                        SatellitePen = New System.Drawing.Pen(pSatelliteViewer.NoSignalOutlineColor, 1)
                    Case SignalToNoiseRatioRating.Poor
                        SatelliteBrush = New System.Drawing.SolidBrush(pSatelliteViewer.PoorSignalFillColor)
                        SatellitePen = New System.Drawing.Pen(pSatelliteViewer.PoorSignalOutlineColor, 1)
                    Case SignalToNoiseRatioRating.Moderate
                        SatelliteBrush = New System.Drawing.SolidBrush(pSatelliteViewer.ModerateSignalFillColor)
                        SatellitePen = New System.Drawing.Pen(pSatelliteViewer.ModerateSignalOutlineColor, 1)
                    Case SignalToNoiseRatioRating.Good
                        SatelliteBrush = New System.Drawing.SolidBrush(pSatelliteViewer.GoodSignalFillColor)
                        SatellitePen = New System.Drawing.Pen(pSatelliteViewer.GoodSignalOutlineColor, 1)
                End Select

                With G
                    ' The icon is a 10×10 body centred on the point, with 5×16 panels 5–10 pixels
                    ' either side of it. Each shape is filled first and then outlined so the
                    ' outline stays visible.
                    .FillEllipse(SatelliteBrush, SatelliteX - 5, SatelliteY - 5, 10, 10)
                    .FillRectangle(SatelliteBrush, SatelliteX - 10, SatelliteY - 8, 5, 16)
                    .FillRectangle(SatelliteBrush, SatelliteX + 5, SatelliteY - 8, 5, 16)
                    .DrawEllipse(SatellitePen, SatelliteX - 5, SatelliteY - 5, 10, 10)
                    .DrawRectangle(SatellitePen, SatelliteX - 10, SatelliteY - 8, 5, 16)
                    .DrawRectangle(SatellitePen, SatelliteX + 5, SatelliteY - 8, 5, 16)
                End With
                SatelliteBrush.Dispose()
                SatellitePen.Dispose()
                ' The PRC label is centred 16 pixels below the satellite, which clears the panels
                ' that reach 8 pixels below the centre.
                If pSatelliteViewer.IsSatellitePrcVisible Then
                    DrawCenteredText(G, Satellite.PRC.ToString, pSatelliteViewer.PrcFont, New System.Drawing.SolidBrush(pSatelliteViewer.PrcColor), SatelliteX, SatelliteY + 16)
                End If
            End If
        Next
        FixLinePen.Dispose()
        ArrowPen.Dispose()
    End Sub

    ''' <summary>
    ''' Centres the text on the given point, then shifts it back inside the control where it would
    ''' spill over an edge.
    ''' </summary>
    Private Sub DrawCenteredText(ByVal g As System.Drawing.Graphics, _
                                 ByVal Text As String, _
                                 ByVal Font As System.Drawing.Font, _
                                 ByVal Brush As System.Drawing.Brush, _
                                 ByVal CenterX As Double, _
                                 ByVal CenterY As Double)
        Dim DrawX As Double
        Dim DrawY As Double
        Dim TextSize As System.Drawing.SizeF = g.MeasureString(Text, Font)
        DrawX = CenterX - (TextSize.Width / 2)
        If DrawX < 0 Then DrawX = 0
        ' The left clamp runs first and the right clamp second. Text wider than the control
        ' therefore ends up aligned to the right edge. For example, text 30 wide centred at 190 on
        ' a 200-wide control starts at 175 and is moved to 170.
        If DrawX + TextSize.Width > pSatelliteViewer.Width Then DrawX = pSatelliteViewer.Width - TextSize.Width
        DrawY = CenterY - (TextSize.Height / 2)
        If DrawY < 0 Then DrawY = 0
        If DrawY + TextSize.Height > pSatelliteViewer.Height Then DrawY = pSatelliteViewer.Height - TextSize.Height
        g.DrawString(Text, Font, Brush, CSng(DrawX), CSng(DrawY))
    End Sub

End Class

''' <summary>
''' Plain data for one sample satellite used only by the designer's painting. All fields are public
''' and set once by the constructor.
''' </summary>
Friend Class DesignerSatellite
    Public Index As Integer
    Public PRC As Integer
    Public Azimuth As Double
    Public Elevation As Integer
    Public SignalToNoiseRatio As Integer
    Public IsFixObtained As Boolean

    ''' <summary>
    ''' Parameter order puts Elevation before Azimuth, which the Satellite1–Satellite7 initialisers
    ''' follow.
    ''' </summary>
    Public Sub New(ByVal Index As Integer, _
                   ByVal PRC As Integer, _
                   ByVal Elevation As Integer, _
                   ByVal Azimuth As Double, _
                   ByVal SignalToNoiseRatio As Integer, _
                   ByVal IsFixObtained As Boolean)
        Me.Index = Index
        Me.PRC = PRC
        Me.Azimuth = Azimuth
        Me.Elevation = Elevation
        Me.SignalToNoiseRatio = SignalToNoiseRatio
        Me.IsFixObtained = IsFixObtained
    End Sub

    ''' <summary>
    ''' Computed on each read from SignalToNoiseRatio. For example, Satellite2 with SNR 0 rates
    ''' None, Satellite3 with 3 rates Poor, and Satellite7 with 35 rates Good.
    ''' </summary>
    Public ReadOnly Property Rating() As SignalToNoiseRatioRating
        Get
            If SignalToNoiseRatio > 0 Then
                If SignalToNoiseRatio <= 15 Then
                    Return SignalToNoiseRatioRating.Poor
                ElseIf SignalToNoiseRatio <= 30 Then
                    Return SignalToNoiseRatioRating.Moderate
                Else
                    Return SignalToNoiseRatioRating.Good
                End If
            Else
                Return SignalToNoiseRatioRating.None
            End If
        End Get
    End Property

End Class

''' <summary>
''' A window holding a SatelliteViewer bound to a Receiver on a serial GPS. The viewer checks
''' its licence when it is constructed; where the check refuses, the window shows the refusal
''' in the viewer's place, and the receiver is not started.
''' </summary>
Public Class SatelliteViewerForm
    Inherits Form

    Private ReadOnly oReceiver As Receiver

    Public Sub New(ByVal settings As DeviceSettings)
        Me.Text = "Satellite Viewer on " & settings.ComPort.ToString()
        Me.ClientSize = New Size(300, 260)
        oReceiver = New Receiver(settings)
        Try
            Dim viewer As New SatelliteViewer()
            viewer.Dock = DockStyle.Fill
            viewer.Receiver = oReceiver
            Me.Controls.Add(viewer)
            oReceiver.Start()
        Catch ex As LicenseException
            Console.WriteLine("SatelliteViewer refused: " & ex.Message)
            Dim message As New Label()
            message.Dock = DockStyle.Fill
            message.TextAlign = ContentAlignment.MiddleCenter
            message.Text = "SatelliteViewer refused:" & vbCrLf & ex.Message
            Me.Controls.Add(message)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        oReceiver.Dispose()
        MyBase.OnFormClosed(e)
    End Sub

End Class

''' <summary>
''' Usage: SatelliteViewerForm.exe [port] [baud rate], e.g. COM3 4800 (the defaults).
''' </summary>
Public Module Program

    Public Sub Main(ByVal args As String())
        Dim port As String = If(args.Length > 0, args(0), "COM3")
        Dim baud As String = If(args.Length > 1, args(1), "4800")
        Dim settings As New DeviceSettings( _
            CType([Enum].Parse(GetType(ComPort), port, True), ComPort), _
            CType([Enum].Parse(GetType(BaudRate), "Baud" & baud, True), BaudRate))
        Application.Run(New SatelliteViewerForm(settings))
    End Sub

End Module

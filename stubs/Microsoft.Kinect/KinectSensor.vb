' Stand-in for the Kinect for Windows SDK v1 (Microsoft.Kinect) and its sensor, a device that no
' registry serves. It holds only the members that PhotoGrab3D calls.
' The sensor sees a scene given by the environment variable KINECT_STANDIN_SCENE: a folder holding
' colour.png (any image that WPF decodes) and depth.png (a 16-bit grayscale PNG, each value a depth
' in mm). While that folder exists KinectSensors holds one connected sensor, otherwise none; a
' running sensor whose folder is taken away stops and KinectSensors raises StatusChanged.
' A started sensor raises the frames of each enabled stream from a DispatcherTimer on the thread
' that started it, at about the frame rate of the stream's format.
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Enum KinectStatus
    Disconnected
    Connected
End Enum

Public Enum ColorImageFormat
    RgbResolution640x480Fps30
    RgbResolution1280x960Fps12
    InfraredResolution640x480Fps30
End Enum

Public Enum DepthImageFormat
    Resolution640x480Fps30
    Resolution320x240Fps30
    Resolution80x60Fps30
End Enum

Public Class KinectSensor
    Private Shared ReadOnly _connected As New KinectSensor
    Private Shared ReadOnly _sensors As New KinectSensorCollection
    Private ReadOnly _colorStream As ColorImageStream
    Private ReadOnly _depthStream As DepthImageStream
    Private _isRunning As Boolean
    Private _colorTimer As DispatcherTimer
    Private _depthTimer As DispatcherTimer

    Public Event ColorFrameReady As EventHandler(Of ColorImageFrameReadyEventArgs)
    Public Event DepthFrameReady As EventHandler(Of DepthImageFrameReadyEventArgs)

    Private Sub New()
        _colorStream = New ColorImageStream(Me)
        _depthStream = New DepthImageStream(Me)
    End Sub

    Friend Shared ReadOnly Property SceneFolder As String
        Get
            Return Environment.GetEnvironmentVariable("KINECT_STANDIN_SCENE")
        End Get
    End Property
    ''' <summary>
    ''' Looks for the scene folder on every read, so a sensor appears once the folder exists.
    ''' </summary>
    Public Shared ReadOnly Property KinectSensors As KinectSensorCollection
        Get
            _sensors.Refresh(If(Directory.Exists(SceneFolder), _connected, Nothing))
            Return _sensors
        End Get
    End Property
    Public ReadOnly Property Status As KinectStatus
        Get
            Return If(Directory.Exists(SceneFolder), KinectStatus.Connected, KinectStatus.Disconnected)
        End Get
    End Property
    ''' <summary>
    ''' The scene folder, which stands where the device's USB path would.
    ''' </summary>
    Public ReadOnly Property DeviceConnectionId As String
        Get
            Return SceneFolder
        End Get
    End Property
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _isRunning
        End Get
    End Property
    Public ReadOnly Property ColorStream As ColorImageStream
        Get
            Return _colorStream
        End Get
    End Property
    Public ReadOnly Property DepthStream As DepthImageStream
        Get
            Return _depthStream
        End Get
    End Property

    ''' <summary>
    ''' A running sensor is left as it is, and one whose scene folder is gone does not start.
    ''' </summary>
    Public Sub Start()
        If _isRunning OrElse Status = KinectStatus.Disconnected Then Exit Sub
        If _colorTimer Is Nothing Then
            _colorTimer = New DispatcherTimer
            _depthTimer = New DispatcherTimer
            AddHandler _colorTimer.Tick, AddressOf ColorTick
            AddHandler _depthTimer.Tick, AddressOf DepthTick
        End If
        _isRunning = True
        UpdateTimers()
    End Sub
    Public Sub [Stop]()
        _isRunning = False
        UpdateTimers()
    End Sub
    ''' <summary>
    ''' Runs the timer of each stream that is enabled while the sensor runs, and stops the others.
    ''' </summary>
    Friend Sub UpdateTimers()
        If _colorTimer Is Nothing Then Exit Sub
        _colorTimer.Interval = _colorStream.FrameInterval
        _colorTimer.IsEnabled = _isRunning AndAlso _colorStream.IsEnabled
        _depthTimer.Interval = _depthStream.FrameInterval
        _depthTimer.IsEnabled = _isRunning AndAlso _depthStream.IsEnabled
    End Sub
    ''' <summary>
    ''' Unplugs the sensor once its scene folder is gone: it stops as Stop does, so no timer ticks
    ''' again, and KinectSensors raises StatusChanged.
    ''' </summary>
    Private Function Unplugged() As Boolean
        If Status = KinectStatus.Connected Then Return False
        [Stop]()
        _sensors.RaiseStatusChanged(Me)
        Return True
    End Function
    Private Sub ColorTick(ByVal sender As Object, ByVal e As EventArgs)
        If Unplugged() Then Exit Sub
        RaiseEvent ColorFrameReady(Me, New ColorImageFrameReadyEventArgs(_colorStream.NewFrame))
    End Sub
    Private Sub DepthTick(ByVal sender As Object, ByVal e As EventArgs)
        If Unplugged() Then Exit Sub
        RaiseEvent DepthFrameReady(Me, New DepthImageFrameReadyEventArgs(_depthStream.NewFrame))
    End Sub
End Class

Public Class KinectSensorCollection
    Private ReadOnly _items As New List(Of KinectSensor)

    ''' <summary>
    ''' Raised once when a running sensor finds its scene folder gone, with the sensor as sender.
    ''' </summary>
    Public Event StatusChanged As EventHandler(Of StatusChangedEventArgs)

    Public ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Integer) As KinectSensor
        Get
            Return _items(Index)
        End Get
    End Property
    Friend Sub Refresh(ByVal Connected As KinectSensor)
        _items.Clear()
        If Connected IsNot Nothing Then _items.Add(Connected)
    End Sub
    Friend Sub RaiseStatusChanged(ByVal Sensor As KinectSensor)
        RaiseEvent StatusChanged(Sensor, New StatusChangedEventArgs)
    End Sub
End Class

Public Class StatusChangedEventArgs
    Inherits EventArgs
End Class

Public Class ColorImageStream
    Private ReadOnly _sensor As KinectSensor
    Private _width As Integer
    Private _height As Integer
    Private _bytesPerPixel As Integer
    Private _pixels As Byte()
    Friend IsEnabled As Boolean
    Friend FrameInterval As TimeSpan

    Friend Sub New(ByVal Sensor As KinectSensor)
        _sensor = Sensor
    End Sub

    ''' <summary>
    ''' Colour formats give colour.png as Bgr32, the infrared one gives it as Gray16.
    ''' </summary>
    Public Sub Enable(ByVal Format As ColorImageFormat)
        Dim Fps As Integer = 30
        Dim PixelFormat As PixelFormat = PixelFormats.Bgr32
        _width = 640
        _height = 480
        If Format = ColorImageFormat.RgbResolution1280x960Fps12 Then
            _width = 1280
            _height = 960
            Fps = 12
        ElseIf Format = ColorImageFormat.InfraredResolution640x480Fps30 Then
            PixelFormat = PixelFormats.Gray16
        End If
        _bytesPerPixel = PixelFormat.BitsPerPixel \ 8
        _pixels = SceneImage.Load("colour.png", PixelFormat, _width, _height)
        FrameInterval = TimeSpan.FromSeconds(1 / Fps)
        IsEnabled = True
        _sensor.UpdateTimers()
    End Sub
    Public Sub Disable()
        IsEnabled = False
        _sensor.UpdateTimers()
    End Sub
    Friend Function NewFrame() As ColorImageFrame
        Return New ColorImageFrame(_width, _height, _bytesPerPixel, _pixels)
    End Function
End Class

Public Class DepthImageStream
    Private ReadOnly _sensor As KinectSensor
    Private _frameWidth As Integer
    Private _frameHeight As Integer
    Private _depths As Short()
    Friend IsEnabled As Boolean
    Friend ReadOnly FrameInterval As TimeSpan = TimeSpan.FromSeconds(1 / 30)

    Friend Sub New(ByVal Sensor As KinectSensor)
        _sensor = Sensor
    End Sub

    ''' <summary>
    ''' The size of the last enabled format; it stays after Disable and Stop.
    ''' </summary>
    Public ReadOnly Property FrameWidth As Integer
        Get
            Return _frameWidth
        End Get
    End Property
    Public ReadOnly Property FrameHeight As Integer
        Get
            Return _frameHeight
        End Get
    End Property
    Public ReadOnly Property MinDepth As Integer = DepthImagePixel.MinKnownDepth
    Public ReadOnly Property MaxDepth As Integer = DepthImagePixel.MaxKnownDepth
    Public ReadOnly Property NominalHorizontalFieldOfView As Single = 58.5F
    Public ReadOnly Property NominalVerticalFieldOfView As Single = 45.6F

    Public Sub Enable(ByVal Format As DepthImageFormat)
        If Format = DepthImageFormat.Resolution80x60Fps30 Then
            _frameWidth = 80
            _frameHeight = 60
        ElseIf Format = DepthImageFormat.Resolution320x240Fps30 Then
            _frameWidth = 320
            _frameHeight = 240
        Else
            _frameWidth = 640
            _frameHeight = 480
        End If
        Dim Bytes As Byte() = SceneImage.Load("depth.png", PixelFormats.Gray16, _frameWidth, _frameHeight)
        ReDim _depths(_frameWidth * _frameHeight - 1)
        Buffer.BlockCopy(Bytes, 0, _depths, 0, Bytes.Length)
        IsEnabled = True
        _sensor.UpdateTimers()
    End Sub
    Public Sub Disable()
        IsEnabled = False
        _sensor.UpdateTimers()
    End Sub
    Friend Function NewFrame() As DepthImageFrame
        Return New DepthImageFrame(_frameWidth, _frameHeight, _depths)
    End Function
End Class

Public Class ColorImageFrameReadyEventArgs
    Inherits EventArgs
    Private ReadOnly _frame As ColorImageFrame

    Friend Sub New(ByVal Frame As ColorImageFrame)
        _frame = Frame
    End Sub
    Public Function OpenColorImageFrame() As ColorImageFrame
        Return _frame
    End Function
End Class

Public Class DepthImageFrameReadyEventArgs
    Inherits EventArgs
    Private ReadOnly _frame As DepthImageFrame

    Friend Sub New(ByVal Frame As DepthImageFrame)
        _frame = Frame
    End Sub
    Public Function OpenDepthImageFrame() As DepthImageFrame
        Return _frame
    End Function
End Class

Public Class ColorImageFrame
    Private ReadOnly _pixels As Byte()

    Friend Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal BytesPerPixel As Integer, ByVal Pixels As Byte())
        Me.Width = Width
        Me.Height = Height
        Me.BytesPerPixel = BytesPerPixel
        _pixels = Pixels
    End Sub

    Public ReadOnly Property Width As Integer
    Public ReadOnly Property Height As Integer
    Public ReadOnly Property BytesPerPixel As Integer
    ''' <summary>
    ''' The number of bytes that CopyPixelDataTo writes.
    ''' </summary>
    Public ReadOnly Property PixelDataLength As Integer
        Get
            Return _pixels.Length
        End Get
    End Property
    Public Sub CopyPixelDataTo(ByVal PixelData As Byte())
        Array.Copy(_pixels, PixelData, _pixels.Length)
    End Sub
    ''' <summary>
    ''' Nothing to free: the frame shares the pixels that its stream decoded on Enable.
    ''' </summary>
    Public Sub Dispose()
    End Sub
End Class

Public Class DepthImageFrame
    Private ReadOnly _depths As Short()

    Friend Sub New(ByVal Width As Integer, ByVal Height As Integer, ByVal Depths As Short())
        Me.Width = Width
        Me.Height = Height
        _depths = Depths
    End Sub

    Public ReadOnly Property Width As Integer
    Public ReadOnly Property Height As Integer
    Public ReadOnly Property BytesPerPixel As Integer = 2
    ''' <summary>
    ''' The number of pixels that CopyDepthImagePixelDataTo writes.
    ''' </summary>
    Public ReadOnly Property PixelDataLength As Integer
        Get
            Return _depths.Length
        End Get
    End Property
    Public ReadOnly Property MinDepth As Integer = DepthImagePixel.MinKnownDepth
    Public ReadOnly Property MaxDepth As Integer = DepthImagePixel.MaxKnownDepth
    Public Sub CopyDepthImagePixelDataTo(ByVal PixelData As DepthImagePixel())
        For Index As Integer = 0 To _depths.Length - 1
            PixelData(Index).Depth = _depths(Index)
        Next
    End Sub
    ''' <summary>
    ''' Nothing to free: the frame shares the depths that its stream decoded on Enable.
    ''' </summary>
    Public Sub Dispose()
    End Sub
End Class

Public Structure DepthImagePixel
    Friend Const MinKnownDepth As Short = 800
    Friend Const MaxKnownDepth As Short = 4000
    ''' <summary>
    ''' Depth in mm. A value of depth.png above Short.MaxValue reads as negative, so unknown.
    ''' </summary>
    Public Depth As Short

    Public ReadOnly Property IsKnownDepth As Boolean
        Get
            Return Depth >= MinKnownDepth AndAlso Depth <= MaxKnownDepth
        End Get
    End Property
End Structure

Friend Module SceneImage
    ''' <summary>
    ''' Decodes a file of the scene folder with WPF's decoders into Format, then scales it to Width
    ''' x Height by taking the nearest pixel, so that neighbouring depths are never blended.
    ''' </summary>
    Friend Function Load(ByVal FileName As String, ByVal Format As PixelFormat, ByVal Width As Integer, ByVal Height As Integer) As Byte()
        Dim FilePath As String = Path.GetFullPath(Path.Combine(KinectSensor.SceneFolder, FileName))
        Dim Decoded As BitmapSource = BitmapFrame.Create(New Uri(FilePath), BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
        Dim Converted As New FormatConvertedBitmap(Decoded, Format, Nothing, 0)
        Dim BytesPerPixel As Integer = Format.BitsPerPixel \ 8
        Dim SourceStride As Integer = Converted.PixelWidth * BytesPerPixel
        Dim Source(SourceStride * Converted.PixelHeight - 1) As Byte
        Converted.CopyPixels(Source, SourceStride, 0)

        Dim Scaled(Width * Height * BytesPerPixel - 1) As Byte
        For Y As Integer = 0 To Height - 1
            For X As Integer = 0 To Width - 1
                Buffer.BlockCopy(Source, (Y * Converted.PixelHeight \ Height) * SourceStride + (X * Converted.PixelWidth \ Width) * BytesPerPixel,
                                 Scaled, (Y * Width + X) * BytesPerPixel, BytesPerPixel)
            Next
        Next
        Return Scaled
    End Function
End Module

' Shows a live Kinect color or infrared preview and a depth preview, captures one color frame and
' one depth frame into a 3D mesh, displays that mesh in a viewport the mouse can orbit, and
' exports it as OBJ with an MTL file and a PNG texture. Sensor handling starts in
' MainWindow_Loaded: when no sensor is listed, a one-second DispatcherTimer polls until one
' appears, and AttachSensor then passes the sensor to RadioVisItemsChanged, which starts it and
' attaches ShowImage and ShowDepth to its frame events. A snapshot replaces those preview handlers
' with GetVisStreamData and GetDepthStreamData. Each of these takes a single frame, detaches
' itself and passes control on, ending with a stopped sensor and UpdateDisplay. The captured data
' lives in SnapShot, which the cutoff boxes, the surface-type toggle and the export reuse without
' a new capture. Camera navigation keeps its state across mouse events in mDown, mLastPos and
' mCenter, and SetCenter refreshes mCenter whenever a mesh is shown.
Imports Microsoft.Kinect
Imports System.Timers
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports PhotoGrab3D.modMesh

Partial Public Class PhotoGrabWindow
    ''' <summary>
    ''' Written after the comment sign at the top of each exported OBJ and MTL file.
    ''' </summary>
    Public Shared AppName As String = "PhotoGrab3D"
    ''' <summary>
    ''' ApplicationIsStillValid compares this with the first comma-separated field of the downloaded
    ''' text, and startup continues only when that field is a larger number.
    ''' </summary>
    Public Shared AppNum As Integer = 100
    Public Shared AppVer As String = "V1.0.0"
    ''' <summary>
    ''' The single sensor every handler works on. It is Nothing until AttachSensor or SnapImage sets
    ''' it, and it returns to Nothing when starting fails or the sensor stops running, so handlers
    ''' that can run without one test for Nothing first.
    ''' </summary>
    Private WithEvents _sensor As KinectSensor
    ''' <summary>
    ''' Stays Nothing until the first capture; export, the cutoff boxes and the surface-type toggle
    ''' check for that, and each new capture replaces it.
    ''' </summary>
    Private SnapShot As modConverters.ImageData ' This is the class used for capturing data and generating surfaces.

    ''' <summary>
    ''' Depth range, in millimeters, of the most recent preview frame; these are the same numbers
    ''' printed on the scale labels.
    ''' </summary>
    Private _scaleMin As Integer
    Private _scaleMax As Integer

    ''' <summary>
    ''' Polls once a second while no sensor is attached. A new timer is created each time polling
    ''' starts, and the field is set back to Nothing once a sensor is found.
    ''' </summary>
    Private WithEvents _sensorCheckTimer As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Far and near cutoffs typed by the user. Both start at -1 and are always passed to
    ''' UpdateDataRange together, so setting one also sends the other's current value.
    ''' </summary>
    Private _farZ As Double = -1
    Private _nearZ As Double = -1

    ''' <summary>
    ''' Pivot for every rotation in Track3D_MouseMove; SetCenter sets it to the middle of the
    ''' bounding box of the displayed vertices.
    ''' </summary>
    Private mCenter As Point3D
    Private mDown As Integer ' inputs are only considered if this is NOT equal to 0!
    Private mMove As Boolean
    ''' <summary>
    ''' Pointer position from the previous mouse event, measured from the center of Track3DN with Y
    ''' growing upward, so subtracting it from the new position gives the drag in that frame.
    ''' </summary>
    Private mLastPos As Point

    Public Sub New()
        InitializeComponent()
        AddHandler Track3DN.MouseDown, AddressOf Button_MouseDown
    End Sub

    ''' <summary>
    ''' The dialog is modal, so the check below runs only after it closes, and a sensor is attached
    ''' only when the dialog reports a change and returns one.
    ''' </summary>
    Private Sub ShowSensorInfo() Handles btnShowSensor.Click
        Dim wInfo As New windowInfo(_sensor)
        wInfo.ShowDialog()
        If wInfo.SensorChanged = True Then '-- A different sensor was selected, have the new sensor displayed!
            If wInfo.SelectedSensor IsNot Nothing Then
                AttachSensor(wInfo.SelectedSensor)
            End If
        End If
    End Sub

#Region "Handeling of Kinect Sensor Attaching"
#Region "Start Up"
    ''' <summary>
    ''' Stops a running sensor so the device is released when the window closes.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If _sensor IsNot Nothing AndAlso _sensor.IsRunning = True Then
            _sensor.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Runs the startup check before anything else, so on failure the window closes without
    ''' subscribing to sensor events or starting a timer. Otherwise it either attaches the first
    ''' listed sensor at once or starts the one-second poll.
    ''' </summary>
    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If Not ApplicationIsStillValid() Then
            Me.Close()
            Exit Sub
        End If
        ' Subscribed once for the life of the window, so plugging or unplugging any sensor later
        ' reaches KinectSensorStatusChangedEvent.
        AddHandler KinectSensor.KinectSensors.StatusChanged, AddressOf KinectSensorStatusChangedEvent
        '-- Check to see if there is already a sensor plugged in.
        Dim sensors As KinectSensorCollection = CheckForSensorAttached()
        ' CheckForSensorAttached returns Nothing rather than an empty collection, so both cases
        ' are tested.
        If sensors Is Nothing OrElse sensors.Count = 0 Then
            '-- If no Kinect sensor is attached, Create timer for checking if one is connected.
            _sensorCheckTimer = New System.Windows.Threading.DispatcherTimer()
            _sensorCheckTimer.Interval = New TimeSpan(0, 0, 0, 1)
            _sensorCheckTimer.IsEnabled = True
            _sensorCheckTimer.Start()
            ' This empty Label is what CheckTimer_Tick fills with the animated searching text and
            ' removes once a sensor appears.
            bgCanvas.Children.Add(New Label())
        Else
            ' Stopping any earlier poll keeps the tick handler from attaching the sensor a second
            ' time.
            If _sensorCheckTimer IsNot Nothing Then
                _sensorCheckTimer.Stop()
                _sensorCheckTimer = Nothing
            End If
            AttachSensor(sensors(0))
        End If
    End Sub
#End Region
#Region "Kinect Status Changed"
    ''' <summary>
    ''' Acts only while a sensor is attached and that sensor is no longer running. It stops and
    ''' drops the sensor, then scans the list again and either attaches the first listed sensor or
    ''' restarts polling.
    ''' </summary>
    Private Sub KinectSensorStatusChangedEvent(ByVal sender As Object, ByVal e As StatusChangedEventArgs)
        If _sensor Is Nothing Then Exit Sub

        If _sensor.IsRunning = False Then '-- If no Kinect sensor is running, Create timer for checking if one is connected.
            ' Stop can throw for a device that has gone away, so the reference is cleared on both
            ' paths.
            Try
                _sensor.Stop()
                _sensor = Nothing
            Catch ex As Exception
                _sensor = Nothing
            End Try
            '-- Check to see if there is already a sensor plugged in.
            Dim sensors As KinectSensorCollection = CheckForSensorAttached()
            If sensors Is Nothing OrElse sensors.Count = 0 Then
                '-- If no Kinect sensor is attached, Create timer for checking if one is connected.
                _sensorCheckTimer = New System.Windows.Threading.DispatcherTimer()
                _sensorCheckTimer.Interval = New TimeSpan(0, 0, 1)
                _sensorCheckTimer.IsEnabled = True
                _sensorCheckTimer.Start()
            Else
                If _sensorCheckTimer IsNot Nothing Then
                    _sensorCheckTimer.Stop()
                    _sensorCheckTimer = Nothing
                End If
                AttachSensor(sensors(0))
            End If
        End If
    End Sub
#End Region
#End Region

#Region "Handeling of Kinect Radio Selections"

    Private Sub ToggleIRChanged() Handles ToggleIR.Click

    End Sub

    ''' <summary>
    ''' Color preview handler attached by RadioVisItemsChanged. It copies one frame and shows it on
    ''' MainImg, reading the bytes as 16-bit gray when infrared is selected and as 32-bit BGR
    ''' otherwise. A Nothing frame means none was available for this event.
    ''' </summary>
    Private Sub ShowImage(ByVal sender As Object, ByVal e As ColorImageFrameReadyEventArgs)
        Dim Img As ColorImageFrame = e.OpenColorImageFrame
        If Img Is Nothing Then Exit Sub

        ' The frame sizes this buffer itself, so it fits whichever color format is currently
        ' enabled.
        Dim PixelData(Img.PixelDataLength - 1) As Byte
        Img.CopyPixelDataTo(PixelData)

        ' Bytes per row; a 640-pixel BGR frame at 4 bytes per pixel gives 2560.
        Dim stride As Integer = Img.Width * Img.BytesPerPixel
        ' The flag is fixed at False, so the data is never reversed here; the image is mirrored by
        ' the LayoutTransform instead, which avoids a copy on every frame.
        Dim bFlipHorizontally As Boolean = False
        Dim FlippedPixelData As Byte()

        If bFlipHorizontally = True Then
            FlippedPixelData = FlipHorizontally(PixelData, Img.Width, Img.BytesPerPixel)
            MainImg.LayoutTransform = Nothing
        Else
            FlippedPixelData = PixelData
            MainImg.LayoutTransform = New ScaleTransform(-1, 1)
        End If

        ' An exception while building the bitmap drops only this frame, and the frame is still
        ' disposed after the block.
        Try
            If ToggleIR.IsChecked Then
                MainImg.Source = BitmapSource.Create(Img.Width, Img.Height, 96, 96, Windows.Media.PixelFormats.Gray16, Nothing, FlippedPixelData, stride)
            Else
                MainImg.Source = BitmapSource.Create(Img.Width, Img.Height, 96, 96, Windows.Media.PixelFormats.Bgr32, Nothing, FlippedPixelData, stride)
            End If

        Catch ex As Exception


        End Try
        Img.Dispose()
    End Sub

    ''' <summary>
    ''' Depth preview handler. It copies the depth pixels, finds the range of known depths in this
    ''' frame, can fill gaps, maps each depth to a 16-bit gray level for ImgDepth, and then writes
    ''' the range it used onto the scale.
    ''' </summary>
    Private Sub ShowDepth(ByVal sender As Object, ByVal e As DepthImageFrameReadyEventArgs)
        Dim img As DepthImageFrame = e.OpenDepthImageFrame
        If img Is Nothing Then Exit Sub

        Dim PixelData(img.PixelDataLength - 1) As DepthImagePixel
        Dim GrayPixelData(img.PixelDataLength - 1) As UShort
        img.CopyDepthImagePixelDataTo(PixelData)


        ' Depth frames use 2 bytes per pixel, so a 640-wide frame has a stride of 1280, which
        ' matches one UShort gray value per pixel.
        Dim stride As Integer = img.Width * img.BytesPerPixel
        Dim bFlipHorizontally As Boolean = False
        ' Fixed at True, so the gray range stretches to each frame's own nearest and farthest
        ' known depths, and the scale labels change from frame to frame.
        Dim bGetDepthRangeFromRawData As Boolean = True
        Dim MaxDepth As Integer
        Dim MinDepth As Integer

        If bFlipHorizontally = True Then
            PixelData = FlipHorizontally(PixelData, _sensor.DepthStream.FrameWidth)
            ImgDepth.LayoutTransform = Nothing
        Else
            ImgDepth.LayoutTransform = New ScaleTransform(-1, 1)
        End If

        If bGetDepthRangeFromRawData = True Then ' Get Min and Max Depth Range from the captured data.
            ' Seeded with opposite extremes so the first known depth sets both values. If no pixel
            ' is known they stay as seeded, a case ConvertToGrayRange handles.
            MaxDepth = Integer.MinValue
            MinDepth = Integer.MaxValue
            For i As Integer = 0 To PixelData.Length - 1
                With PixelData(i)
                    If .IsKnownDepth Then
                        If .Depth > MaxDepth Then MaxDepth = .Depth
                        If .Depth < MinDepth Then MinDepth = .Depth
                    End If
                End With
            Next
        Else ' Set Depth Range from Kinect Camera's technical limits
            MaxDepth = img.MaxDepth
            MinDepth = img.MinDepth
        End If

        ' Runs after the range is found, so filled-in values do not widen the gray range. The
        ' bounds passed are the frame's own depth limits.
        If CBool(ToggleFillInMissing.IsChecked) Then '-- Cuts off data above and below set range, then replaces them with NEARER DATA.
            BoundDataToMaxMin(PixelData, CShort(img.MaxDepth), CShort(img.MinDepth))
        End If

        '-- Convert Data to Gray Scale
        For i As Integer = 0 To PixelData.Length - 1
            ' Depth is a Short, so the Short overload is chosen: nearer pixels come out lighter
            ' and farther ones darker.
            GrayPixelData(i) = ConvertToGrayRange(PixelData(i).Depth, MinDepth, MaxDepth)
        Next

        Try
            ImgDepth.Source = BitmapSource.Create(img.Width, img.Height, 96, 96, Windows.Media.PixelFormats.Gray16, Nothing, GrayPixelData, stride)
        Catch ex As Exception


        End Try
        img.Dispose()
        _scaleMax = MaxDepth
        _scaleMin = MinDepth

        UpdateScale(String.Concat(_scaleMin.ToString, " mm"), String.Concat(_scaleMax.ToString, " mm"))

    End Sub
    ''' <summary>
    ''' Finds the canvas tagged scale in bgDepthCanvas. On the first frame there is none yet, so
    ''' ShowScale builds it. After that only the label texts are replaced: the label tagged top gets
    ''' the maximum and the one tagged bottom the minimum.
    ''' </summary>
    Private Sub UpdateScale(ByVal MinVal As String, ByVal MaxVal As String)
        Dim ScaleCnvs As Canvas = Nothing

        For i As Integer = 0 To bgDepthCanvas.Children.Count - 1
            ScaleCnvs = TryCast(bgDepthCanvas.Children.Item(i), Canvas)
            If ScaleCnvs IsNot Nothing AndAlso ScaleCnvs.Tag.ToString.ToLower = "scale" Then
                Exit For
            End If
        Next
        If ScaleCnvs Is Nothing Then
            ShowScale(MinVal, MaxVal)
            Exit Sub
        End If
        Dim CnvsChilds As UIElementCollection = ScaleCnvs.Children
        Dim lbl As Label

        For i As Integer = 0 To CnvsChilds.Count - 1
            lbl = TryCast(CnvsChilds.Item(i), Label)
            If lbl IsNot Nothing Then
                If lbl.Tag.ToString.ToLower = "top" Then
                    lbl.Content = MaxVal
                ElseIf lbl.Tag.ToString.ToLower = "bottom" Then
                    lbl.Content = MinVal
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Builds the depth legend: a 20 by 80 gradient bar with the far value labeled at its top and
    ''' the near value below it, placed 10 units in from the top-left of bgDepthCanvas. UpdateScale
    ''' finds the canvas and labels later through the tags set here.
    ''' </summary>
    Private Sub ShowScale(ByVal MinVal As String, ByVal MaxVal As String)
        Dim cnvs As New Canvas
        cnvs.Tag = "scale"
        cnvs.Height = 130


        Dim Rect As New Rectangle
        Rect.Width = 20
        Rect.Height = 80

        ' Runs from black at the top to white at the bottom, matching the depth image, where the
        ' maximum depth is darkest and the minimum lightest.
        Dim Gd As New LinearGradientBrush(Colors.Black, Colors.White, New Point(0, 0), New Point(0, 1))
        Dim StrokeClr As Brush = Brushes.Blue
        Rect.Stroke = StrokeClr
        Rect.Fill = Gd
        Rect.Tag = "grad"
        Canvas.SetTop(Rect, 0)
        Canvas.SetLeft(Rect, 0)
        cnvs.Children.Add(Rect)

        Dim lblMax As New Label
        Dim lblMin As New Label

        lblMax.Content = MaxVal
        lblMax.Tag = "top"

        lblMin.Content = MinVal
        lblMin.Tag = "bottom"
        Canvas.SetTop(lblMax, 0)
        Canvas.SetLeft(lblMax, 25)
        Canvas.SetTop(lblMin, 60)
        Canvas.SetLeft(lblMin, 25)

        cnvs.Children.Add(lblMax)
        cnvs.Children.Add(lblMin)

        Canvas.SetTop(cnvs, 10)
        Canvas.SetLeft(cnvs, 10)

        bgDepthCanvas.Children.Add(cnvs)

    End Sub
    ''' <summary>
    ''' Removes Canvas children of bgDepthCanvas while walking them by index. Each removal shortens
    ''' the collection, so the check at the end leaves the loop once the index passes the new count.
    ''' </summary>
    Private Sub ClearScale()
        For i As Integer = 0 To bgDepthCanvas.Children.Count - 1
            Dim cnvs As Canvas = TryCast(bgDepthCanvas.Children.Item(i), Canvas)
            If cnvs IsNot Nothing Then
                bgDepthCanvas.Children.Remove(cnvs)
            End If
            If i > bgDepthCanvas.Children.Count - 1 Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Maps a depth linearly onto 0 to 65535 between MinValue and MaxValue and, unless Invert is
    ''' set, flips the result so near is white. Example: MinValue 500, MaxValue 4000 and Distance
    ''' 2250 give 1750 times 65535 over 3500, which is 32767.5. Flipped it is still 32767.5, and the
    ''' conversion to UShort rounds it to the even 32768.
    ''' </summary>
    Private Function ConvertToGrayRange(ByVal Distance As Short, ByVal MinValue As Integer, ByVal MaxValue As Integer, Optional ByVal Invert As Boolean = False) As UShort
        ' Capping MinValue lets the raised Distance below still fit in a Short, even when MinValue
        ' arrives as Integer.MaxValue from a frame with no known depth.
        MinValue = Math.Min(MinValue, Short.MaxValue)
        ' Depths nearer than MinValue are lifted to it, so they map to 0 and come out white after
        ' the flip.
        Distance = Math.Max(MinValue, Distance)

        ' The Integer difference is widened to Double before the multiply, and the divisor is taken
        ' in Double, so neither a depth span nor a frame with no known depth (MaxValue still at
        ' Integer.MinValue) overflows Integer arithmetic. If Min = Max and Distance = Min, this is
        ' 0/0, which gives the NaN handled below. Depths at or beyond MaxValue come out black.
        Dim GrayScale As Double = (Distance - MinValue) * CDbl(UShort.MaxValue) / (MaxValue - CDbl(MinValue))
        ' That case is drawn white whatever Invert says.
        If Double.IsNaN(GrayScale) = True Then
            Return UShort.MaxValue

        ElseIf Invert = True Then
            ' The Math.Min cap keeps depths beyond MaxValue at the end of the range instead of
            ' passing the UShort conversion a value larger than it can hold.
            Return CType(Math.Min(GrayScale, UShort.MaxValue), UShort)
        Else
            Return CType(UShort.MaxValue - Math.Min(GrayScale, UShort.MaxValue), UShort)
        End If
    End Function
    ''' <summary>
    ''' Integer form of the same mapping without the clamps; a scale past 65535 wraps through Mod.
    ''' Example: MinValue 0, MaxValue 1000 and Distance 1500 give 98302.5, which wraps to 32767.5
    ''' and, flipped, rounds to 32768.
    ''' </summary>
    Private Function ConvertToGrayRange(ByVal Distance As Integer, ByVal MinValue As Integer, ByVal MaxValue As Integer, Optional ByVal Invert As Boolean = False) As UShort
        Dim GrayScale As Double = (Distance - MinValue) * CDbl(UShort.MaxValue) / (MaxValue - MinValue)
        If Double.IsNaN(GrayScale) = True Then
            Return UShort.MaxValue

        ElseIf Invert = True Then
            Return CType(GrayScale Mod UShort.MaxValue, UShort)
        Else
            Return CType(UShort.MaxValue - GrayScale Mod UShort.MaxValue, UShort)
        End If
    End Function
    ''' <summary>
    ''' Fills out-of-range values in raw Short depths from neighbors on the same row. Each row of
    ''' FrameWidth values is walked left to right. The last in-range value seen is the floor, and
    ''' the first in-range value after the pixel is the ceiling. An out-of-range pixel takes their
    ''' average, or whichever one exists.
    ''' </summary>
    Private Sub BoundDataToMaxMin(ByVal DepthData() As Short, ByVal Max As Short, ByVal Min As Short)
        Dim tFloorData As Short
        Dim tCeilingData As Short
        Dim FlrMaxCeil As Short
        For i As Integer = 0 To DepthData.Length - 1 Step _sensor.DepthStream.FrameWidth     '- Loop through on the Y axis...
            tFloorData = Short.MaxValue
            tCeilingData = Short.MaxValue
            For j As Integer = i To i + _sensor.DepthStream.FrameWidth - 1                   ' For every X at this Y on the current line...

                ' Leaves the method at the array's end when its length is not a whole number of
                ' rows.
                If j > DepthData.Length - 1 Then
                    Exit Sub
                End If

                ' The forward sweep ends at the row's last pixel, so a gap never borrows a value
                ' from the next row.
                If DepthData(j) > Max Then                                                     ' If this pixels depth is above the set maxDepth
                    For a As Integer = j + 1 To i + _sensor.DepthStream.FrameWidth - 1         '  - FORWARD sweep on X, get first ceiling or floor depth
                        If DepthData(a) < Max Then          '  - and stop there.
                            tCeilingData = DepthData(a)
                            Exit For
                        End If
                    Next
                    ' Short.MaxValue marks a floor or ceiling that was not found. With floor 1000
                    ' and ceiling 1200 the pixel becomes 1100.
                    If tFloorData < Short.MaxValue AndAlso tCeilingData < Short.MaxValue Then   'if both a floor and ceiling were found
                        FlrMaxCeil = CType((tFloorData + tCeilingData) / 2, Short)          ' -- flr = avg(flr+ceil)/2
                    ElseIf tFloorData = Short.MaxValue AndAlso tCeilingData < Short.MaxValue Then '-- else, if only a ceiling is there use that.
                        FlrMaxCeil = tCeilingData
                    ElseIf tFloorData < Short.MaxValue AndAlso tCeilingData = Short.MaxValue Then '-- else, if only a floor is there use that
                        FlrMaxCeil = tFloorData
                    Else
                        ' With neither neighbor found, the pixel takes the last fill value, which
                        ' carries over from earlier pixels and rows, or 0 if none has been
                        ' computed yet in this call.
                        FlrMaxCeil = FlrMaxCeil
                    End If
                    DepthData(j) = FlrMaxCeil
                ElseIf DepthData(j) < Min Then
                    For a As Integer = j + 1 To i + _sensor.DepthStream.FrameWidth - 1
                        If DepthData(a) > Min Then          '  - and stop there.
                            tCeilingData = DepthData(a)
                            Exit For
                        End If
                    Next
                    If tFloorData < Short.MaxValue AndAlso tCeilingData < Short.MaxValue Then   'if both a floor and ceiling were found
                        FlrMaxCeil = CType((tFloorData + tCeilingData) / 2, Short)          ' -- flr = avg(flr+ceil)/2
                    ElseIf tFloorData = Short.MaxValue AndAlso tCeilingData < Short.MaxValue Then '-- else, if only a ceiling is there use that.
                        FlrMaxCeil = tCeilingData
                    ElseIf tFloorData < Short.MaxValue AndAlso tCeilingData = Short.MaxValue Then '-- else, if only a floor is there use that
                        FlrMaxCeil = tFloorData
                    Else
                        FlrMaxCeil = FlrMaxCeil
                    End If
                    DepthData(j) = FlrMaxCeil
                Else
                    ' An in-range pixel becomes the floor for the pixels after it.
                    tFloorData = DepthData(j)   ' - Else, Store Distance into Fl
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Gap filling for DepthImagePixel frames, used by both the preview and the capture. A pixel
    ''' counts as good when its depth is marked known. Unknown pixels whose depth lies beyond Max or
    ''' below Min are replaced; unknown pixels inside the range are left as they are.
    ''' </summary>
    Private Sub BoundDataToMaxMin(ByVal DepthData() As DepthImagePixel, ByVal Max As Integer, ByVal Min As Integer)
        Dim tFloorData As Integer
        Dim tCeilingData As Integer
        Dim FlrMaxCeil As Integer
        For i As Integer = 0 To DepthData.Length - 1 Step _sensor.DepthStream.FrameWidth     '- Loop through on the Y axis...
            ' Floor and ceiling restart empty on each row, so values never cross between rows.
            tFloorData = Short.MaxValue
            tCeilingData = Short.MaxValue
            For j As Integer = i To i + _sensor.DepthStream.FrameWidth - 1                   ' For every X at this Y on the current line...

                If j > DepthData.Length - 1 Then
                    Exit Sub
                End If
                With DepthData(j)

                    ' A known pixel becomes the new floor and clears the ceiling, so each later
                    ' gap searches ahead for its own.
                    If .IsKnownDepth Then
                        tFloorData = .Depth
                        tCeilingData = Short.MaxValue   ' A later gap looks for its own ceiling.
                    ElseIf .Depth > Max Then                                                     ' If this pixels depth is above the set maxDepth
                        For a As Integer = j + 1 To i + _sensor.DepthStream.FrameWidth - 1         '  - FORWARD sweep on X, get first ceiling or floor depth
                            If DepthData(a).IsKnownDepth Then          '  - and stop there.
                                tCeilingData = DepthData(a).Depth
                                Exit For
                            End If
                        Next
                        If tFloorData < Short.MaxValue AndAlso tCeilingData < Short.MaxValue Then   'if both a floor and ceiling were found
                            ' The average is taken in Double and the conversion rounds half to
                            ' even: a floor of 1000 and a ceiling of 1201 give 1100.5, which is
                            ' stored as 1100.
                            FlrMaxCeil = CType((tFloorData + tCeilingData) / 2, Integer)          ' -- flr = avg(flr+ceil)/2
                        ElseIf tFloorData = Short.MaxValue AndAlso tCeilingData < Short.MaxValue Then '-- else, if only a ceiling is there use that.
                            FlrMaxCeil = tCeilingData
                        ElseIf tFloorData < Short.MaxValue AndAlso tCeilingData = Short.MaxValue Then '-- else, if only a floor is there use that
                            FlrMaxCeil = tFloorData
                        Else
                            ' FlrMaxCeil is not reset between rows; it starts at 0 on each call
                            ' and otherwise keeps the last value written.
                            FlrMaxCeil = FlrMaxCeil
                        End If
                        DepthData(j).Depth = CShort(FlrMaxCeil)
                    ElseIf .Depth < Min Then   ' If this pixels depth is below the set minDepth
                        For a As Integer = j + 1 To i + _sensor.DepthStream.FrameWidth - 1     '  - FORWARD sweep on X, and get first ceiling/floor depth
                            If DepthData(a).IsKnownDepth Then               '  - and stop there.
                                tCeilingData = DepthData(a).Depth
                                Exit For
                            End If
                        Next
                        If tFloorData < Short.MaxValue AndAlso tCeilingData < Short.MaxValue Then   'if both a floor and ceiling were found
                            FlrMaxCeil = CType((tFloorData + tCeilingData) / 2, Integer)          ' -- flr = avg(flr+ceil)/2
                        ElseIf tFloorData = Short.MaxValue AndAlso tCeilingData < Short.MaxValue Then '-- else, if only a ceiling is there use that.
                            FlrMaxCeil = tCeilingData
                        ElseIf tFloorData < Short.MaxValue AndAlso tCeilingData = Short.MaxValue Then '-- else, if only a floor is there use that
                            FlrMaxCeil = tFloorData
                        Else
                            FlrMaxCeil = FlrMaxCeil
                        End If
                        DepthData(j).Depth = CShort(FlrMaxCeil)
                    End If
                End With
            Next
        Next
    End Sub

    ''' <summary>
    ''' Mirrors each row of packed pixels. RowStride is bytes per row. With Width 640 and
    ''' BytesPerPixel 4, RowStride is 2560, and the first pixel of a row takes bytes 2556 to 2559
    ''' of that row, keeping the byte order inside the pixel.
    ''' </summary>
    Private Function FlipHorizontally(ByVal ByteData() As Byte, ByVal Width As Integer, ByVal BytesPerPixel As Integer) As Byte()
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim ByteFlip(ByteData.Length - 1) As Byte
        Dim RowStride As Integer = Width * BytesPerPixel

        For i = 0 To ByteData.Length - 1 Step RowStride
            For j = 0 To RowStride - 1 Step BytesPerPixel
                For k = 0 To BytesPerPixel - 1
                    ByteFlip(i + j + k) = ByteData(i + RowStride - j - BytesPerPixel + k)
                Next
            Next
        Next
        Return ByteFlip
    End Function
    ''' <summary>
    ''' Mirrors each row of Width pixels, so a row a b c d becomes d c b a. The length must be a
    ''' whole number of rows, or the last partial row indexes past the end.
    ''' </summary>
    Private Function FlipHorizontally(ByVal Data() As DepthImagePixel, ByVal Width As Integer) As DepthImagePixel()
        Dim i As Integer
        Dim j As Integer
        Dim FlipData(Data.Length - 1) As DepthImagePixel

        For i = 0 To Data.Length - 1 Step Width
            For j = 0 To Width - 1
                FlipData(i + j) = Data(i + Width - 1 - j)
            Next
        Next
        Return FlipData
    End Function
    ''' <summary>
    ''' Short version of the same row mirror, with the same whole-rows requirement.
    ''' </summary>
    Private Function FlipHorizontally(ByVal Data() As Short, ByVal Width As Integer) As Short()
        Dim i As Integer
        Dim j As Integer
        Dim FlipData(Data.Length - 1) As Short

        For i = 0 To Data.Length - 1 Step Width
            For j = 0 To Width - 1
                FlipData(i + j) = Data(i + Width - 1 - j)
            Next
        Next
        Return FlipData
    End Function

#End Region

#Region "Sensor Selection, Start/Stop/Image Stream setup"
    ''' <summary>
    ''' Returns the sensor list, or Nothing when it is empty, which is why callers test for both.
    ''' </summary>
    Private Function CheckForSensorAttached() As KinectSensorCollection
        Dim sensors As KinectSensorCollection = KinectSensor.KinectSensors
        If sensors.Count = 0 Then
            Return Nothing
        End If
        Return sensors
    End Function
    ''' <summary>
    ''' Makes the given sensor current and, unless it is Nothing, hands over to
    ''' RadioVisItemsChanged, which starts it and attaches the preview handlers.
    ''' </summary>
    Private Sub AttachSensor(ByVal SelectedKinectSensor As KinectSensor)
        _sensor = SelectedKinectSensor
        If _sensor IsNot Nothing Then
            RadioVisItemsChanged()
        End If
    End Sub
    ''' <summary>
    ''' Runs each second while polling. With no sensor, it advances the text of the first Label in
    ''' bgCanvas by one dot, cycling through one, two, three dots and none; an empty label starts at
    ''' one dot. Once a sensor is listed, polling stops, the label is removed and the first sensor
    ''' is attached.
    ''' </summary>
    Private Sub CheckTimer_Tick() Handles _sensorCheckTimer.Tick
        Dim sensors As KinectSensorCollection = CheckForSensorAttached()
        If sensors Is Nothing OrElse sensors.Count = 0 Then
            For Each o In bgCanvas.Children
                Dim lbl As Label = TryCast(o, Label)
                If lbl Is Nothing Then Continue For
                If lbl.Content IsNot Nothing Then
                    Select Case lbl.Content.ToString
                        Case "Searching for Kinect Sensor."
                            lbl.Content = "Searching for Kinect Sensor.."
                        Case "Searching for Kinect Sensor.."
                            lbl.Content = "Searching for Kinect Sensor..."
                        Case "Searching for Kinect Sensor..."
                            lbl.Content = "Searching for Kinect Sensor"
                        Case Else
                            lbl.Content = "Searching for Kinect Sensor."
                    End Select
                Else
                    lbl.Content = "Searching for Kinect Sensor."
                End If
                Exit For
            Next
        Else
            If _sensorCheckTimer IsNot Nothing Then
                _sensorCheckTimer.Stop()
                _sensorCheckTimer = Nothing

                For Each o In bgCanvas.Children
                    Dim lbl As Label = TryCast(o, Label)
                    If lbl Is Nothing Then Continue For
                    ' The label is removed inside the For Each, and Exit For leaves before the
                    ' enumerator moves over the changed collection.
                    bgCanvas.Children.Remove(lbl)
                    Exit For
                Next

            End If
            AttachSensor(sensors(0))
        End If
    End Sub

    ''' <summary>
    ''' Restores the live preview when the 2D tab is showing. The one-shot capture handlers are
    ''' detached first so they cannot catch a preview frame, and then streams and preview handlers
    ''' are set up again.
    ''' </summary>
    Private Sub ReSelect2DTab()
        If tab2D.IsVisible = False Then Exit Sub
        If _sensor Is Nothing Then Exit Sub
        RemoveHandler _sensor.ColorFrameReady, AddressOf GetVisStreamData
        RemoveHandler _sensor.DepthFrameReady, AddressOf GetDepthStreamData
        RadioVisItemsChanged()
    End Sub

    ''' <summary>
    ''' Configures the streams from the 2D controls. It starts the sensor, enables depth at the
    ''' chosen resolution when depth is shown, enables color as infrared or RGB, and attaches the
    ''' preview handlers. It then copies the same choices into the 3D radios, so a capture defaults
    ''' to what is being previewed.
    ''' </summary>
    Private Sub RadioVisItemsChanged() Handles radRes640.Click, radRes1280.Click, radDepth640.Click, radDepth320.Click, radDepth80.Click
        If _sensor Is Nothing Then Exit Sub
        Dim NumberOfSecondsForSensorStartCheck As Integer = 5
        Dim dtStart As Date = Now
        ' Calls Start repeatedly until the sensor runs or 5 seconds have passed. The loop runs on
        ' the UI thread, so the window does not respond meanwhile.
        Do
            Try
                _sensor.Start()
            Catch ex As Exception

            End Try
            If _sensor.IsRunning Then Exit Do
            Dim ts As TimeSpan = Now - dtStart
            If ts.TotalSeconds >= NumberOfSecondsForSensorStartCheck Then Exit Do
        Loop
        ' If the sensor never started, it is dropped and polling begins with a searching label, as
        ' at startup.
        If _sensor.IsRunning = False Then
            _sensor = Nothing
            _sensorCheckTimer = New System.Windows.Threading.DispatcherTimer()
            _sensorCheckTimer.Interval = New TimeSpan(0, 0, 1)
            _sensorCheckTimer.IsEnabled = True
            _sensorCheckTimer.Start()
            bgCanvas.Children.Add(New Label())
            Exit Sub
        End If
        If ToggleDepth.IsChecked Then
            ' Removing before adding keeps a single subscription however often this runs, because
            ' removing a handler that is not attached does nothing.
            RemoveHandler _sensor.DepthFrameReady, AddressOf ShowDepth
            scrollDepth.Visibility = Windows.Visibility.Visible
            ' If none of these radios is checked, Enable is not called and the stream keeps its
            ' previous format.
            If radDepth80.IsChecked Then
                _sensor.DepthStream.Enable(DepthImageFormat.Resolution80x60Fps30)
            ElseIf radDepth320.IsChecked Then
                _sensor.DepthStream.Enable(DepthImageFormat.Resolution320x240Fps30)
            ElseIf radDepth640.IsChecked Then
                _sensor.DepthStream.Enable(DepthImageFormat.Resolution640x480Fps30)
            End If
            AddHandler _sensor.DepthFrameReady, AddressOf ShowDepth
        Else
            RemoveHandler _sensor.DepthFrameReady, AddressOf ShowDepth
            scrollDepth.Visibility = Windows.Visibility.Collapsed
        End If
        ' The same remove-then-add pattern applies to the color preview handler.
        RemoveHandler _sensor.ColorFrameReady, AddressOf ShowImage
        If ToggleIR.IsChecked Then
            _sensor.ColorStream.Enable(ColorImageFormat.InfraredResolution640x480Fps30)
        Else
            If radRes640.IsChecked Then
                _sensor.ColorStream.Enable(ColorImageFormat.RgbResolution640x480Fps30)
            ElseIf radRes1280.IsChecked Then
                _sensor.ColorStream.Enable(ColorImageFormat.RgbResolution1280x960Fps12)
            End If
        End If
        AddHandler _sensor.ColorFrameReady, AddressOf ShowImage

        ' Copies the 2D depth resolution into the 3D radios, leaving exactly one of them checked.
        If radDepth80.IsChecked Then
            rad3DDepth80.IsChecked = True
            rad3DDepth320.IsChecked = False
            rad3DDepth640.IsChecked = False
        ElseIf radDepth320.IsChecked Then
            rad3DDepth80.IsChecked = False
            rad3DDepth320.IsChecked = True
            rad3DDepth640.IsChecked = False
        ElseIf radDepth640.IsChecked Then
            rad3DDepth80.IsChecked = False
            rad3DDepth320.IsChecked = False
            rad3DDepth640.IsChecked = True
        End If

        ' Copies the color choice the same way. Infrared takes precedence over the resolution
        ' radios, and the OFF radio is cleared in every branch.
        If ToggleIR.IsChecked Then
            _sensor.ColorStream.Enable(ColorImageFormat.InfraredResolution640x480Fps30)
            rad3DResIR.IsChecked = True
            rad3DRes640.IsChecked = False
            rad3DRes1280.IsChecked = False
            rad3DResOFF.IsChecked = False
        ElseIf radRes640.IsChecked Then
            rad3DResIR.IsChecked = False
            rad3DRes640.IsChecked = True
            rad3DRes1280.IsChecked = False
            rad3DResOFF.IsChecked = False
        ElseIf radRes1280.IsChecked Then
            rad3DResIR.IsChecked = False
            rad3DRes640.IsChecked = False
            rad3DRes1280.IsChecked = True
            rad3DResOFF.IsChecked = False
        End If


    End Sub

    ''' <summary>
    ''' Turning depth off only detaches the preview and hides its panel, leaving the stream enabled.
    ''' Turning it on goes back through RadioVisItemsChanged, which enables the stream and attaches
    ''' the handler again.
    ''' </summary>
    Private Sub ShowDepthStreamToggleChange() Handles ToggleDepth.Click
        If Not ToggleDepth.IsChecked Then
            If _sensor IsNot Nothing Then
                RemoveHandler _sensor.DepthFrameReady, AddressOf ShowDepth
            End If
            scrollDepth.Visibility = Windows.Visibility.Collapsed
        Else
            scrollDepth.Visibility = Windows.Visibility.Visible
            RadioVisItemsChanged()
        End If
    End Sub

    Private Sub ShowIRStreamToggleChange() Handles ToggleIR.Click
        RadioVisItemsChanged()

    End Sub

    ''' <summary>
    ''' First step of a capture. It makes sure a sensor is running, picks the texture's color format
    ''' from the 3D radios, disables the button, shows a wait cursor and detaches the preview
    ''' handlers. With texture OFF it goes straight to the depth step; otherwise GetVisStreamData
    ''' takes one color frame and then starts the depth step.
    ''' </summary>
    Private Sub SnapImage() Handles TakeSnapshot.Click
        ' Unlike RadioVisItemsChanged, this starts the first listed sensor with a single Start
        ' call and no retry.
        If _sensor Is Nothing OrElse _sensor.IsRunning = False Then
            Dim sensors As KinectSensorCollection = KinectSensor.KinectSensors
            If sensors.Count = 0 Then
                MsgBox("No compatible Kinect V1.0 Sensors attached. Unable to take Snap Shot.", MsgBoxStyle.Critical, "No Camera Found")
                Exit Sub
            End If
            _sensor = sensors(0)
            _sensor.Start()
        End If

        If rad3DResIR.IsChecked Then
            _sensor.ColorStream.Enable(ColorImageFormat.InfraredResolution640x480Fps30)
        ElseIf rad3DRes640.IsChecked Then
            _sensor.ColorStream.Enable(ColorImageFormat.RgbResolution640x480Fps30)
        ElseIf rad3DRes1280.IsChecked Then
            _sensor.ColorStream.Enable(ColorImageFormat.RgbResolution1280x960Fps12)
        End If

        ' Only GetDepthStreamData enables the button again, after the mesh is shown, so a second
        ' capture cannot start while one is in progress.
        TakeSnapshot.IsEnabled = False
        Cursor = Cursors.Wait

        ' Detached so preview frames do not compete with the capture handlers.
        RemoveHandler _sensor.ColorFrameReady, AddressOf ShowImage
        RemoveHandler _sensor.DepthFrameReady, AddressOf ShowDepth
        If rad3DResOFF.IsChecked Then
            SnapShot = New modConverters.ImageData(_sensor, Nothing)
            SnapShot.SetTextureImage = modConverters.ImageData.ImageType.None
            If rad3DDepth80.IsChecked Then
                _sensor.DepthStream.Enable(DepthImageFormat.Resolution80x60Fps30)
            ElseIf rad3DDepth320.IsChecked Then
                _sensor.DepthStream.Enable(DepthImageFormat.Resolution320x240Fps30)
            ElseIf rad3DDepth640.IsChecked Then
                _sensor.DepthStream.Enable(DepthImageFormat.Resolution640x480Fps30)
            End If
            AddHandler _sensor.DepthFrameReady, AddressOf GetDepthStreamData
        Else
            AddHandler _sensor.ColorFrameReady, AddressOf GetVisStreamData
        End If
    End Sub
    ''' <summary>
    ''' Last step of a capture: shows the 3D tab, clears its availability label and removes the wait
    ''' cursor set in SnapImage.
    ''' </summary>
    Private Sub SnapImageCompleted()
        tab3D.IsSelected = True
        lbl3DAvailable.Content = ""
        Cursor = Nothing
    End Sub
    ''' <summary>
    ''' Takes exactly one color frame for the texture. The first frame that opens detaches this
    ''' handler and disables the color stream. A Nothing frame leaves the handler attached for the
    ''' next event.
    ''' </summary>
    Private Sub GetVisStreamData(ByVal sender As Object, ByVal e As ColorImageFrameReadyEventArgs)
        Dim Img As ColorImageFrame = e.OpenColorImageFrame
        If Img Is Nothing Then Exit Sub
        RemoveHandler _sensor.ColorFrameReady, AddressOf GetVisStreamData
        _sensor.ColorStream.Disable()

        Dim PixelData(Img.PixelDataLength - 1) As Byte
        Img.CopyPixelDataTo(PixelData)
        ' The bytes themselves are mirrored, and GetDepthStreamData mirrors the depth the same
        ' way, so texture and depth stay aligned with each other and with the mirrored preview.
        PixelData = FlipHorizontally(PixelData, Img.Width, Img.BytesPerPixel)
        Dim stride As Integer = Img.Width * Img.BytesPerPixel

        Dim ImgOut As New Image

        Dim bTextureImgIsIR As Boolean = False
        If rad3DResIR.IsChecked Then
            ImgOut.Source = BitmapSource.Create(Img.Width, Img.Height, 96, 96, Windows.Media.PixelFormats.Gray16, Nothing, PixelData, stride)
            bTextureImgIsIR = True
        Else
            ImgOut.Source = BitmapSource.Create(Img.Width, Img.Height, 96, 96, Windows.Media.PixelFormats.Bgr32, Nothing, PixelData, stride)
        End If

        ' A new ImageData is created for each capture, holding the sensor and the texture; the
        ' depth is added in the next step.
        SnapShot = New modConverters.ImageData(_sensor, ImgOut)
        If bTextureImgIsIR Then
            SnapShot.SetTextureImage = modConverters.ImageData.ImageType.IR
        Else
            SnapShot.SetTextureImage = modConverters.ImageData.ImageType.Visual
        End If
        Img.Dispose()
        ' Starts the second half of the capture: depth is enabled at the 3D resolution and the
        ' next depth frame goes to GetDepthStreamData.
        If rad3DDepth80.IsChecked Then
            _sensor.DepthStream.Enable(DepthImageFormat.Resolution80x60Fps30)
        ElseIf rad3DDepth320.IsChecked Then
            _sensor.DepthStream.Enable(DepthImageFormat.Resolution320x240Fps30)
        ElseIf rad3DDepth640.IsChecked Then
            _sensor.DepthStream.Enable(DepthImageFormat.Resolution640x480Fps30)
        End If
        AddHandler _sensor.DepthFrameReady, AddressOf GetDepthStreamData
    End Sub
    ''' <summary>
    ''' Takes exactly one depth frame and finishes the capture. It detaches itself and disables
    ''' depth on the first frame that opens, then mirrors the data and can fill gaps. It hands the
    ''' data to SnapShot, builds the mesh, stops the sensor and shows the result. SnapShot must
    ''' already exist, which SnapImage or GetVisStreamData ensures.
    ''' </summary>
    Private Sub GetDepthStreamData(ByVal sender As Object, ByVal e As DepthImageFrameReadyEventArgs)
        Dim img As DepthImageFrame = e.OpenDepthImageFrame
        If img Is Nothing Then Exit Sub
        RemoveHandler _sensor.DepthFrameReady, AddressOf GetDepthStreamData
        _sensor.DepthStream.Disable()

        Dim PixelData(img.PixelDataLength - 1) As DepthImagePixel
        img.CopyDepthImagePixelDataTo(PixelData)
        PixelData = FlipHorizontally(PixelData, _sensor.DepthStream.FrameWidth)
        If CBool(ToggleFillInMissing.IsChecked) Then '-- Cuts off data above and below set range, then replaces them with NEARER DATA.
            ' The frame's depth limits are read here, before the frame is disposed below.
            BoundDataToMaxMin(PixelData, CShort(img.MaxDepth), CShort(img.MinDepth))
        End If
        img.Dispose()
        SnapShot.AddDepthData = PixelData


        ' The surface type is read at capture time; ToggleGenerateFlotingSurfaces can rebuild with
        ' another type later without a new capture.
        If ToggleFloating3D.IsChecked Then
            SnapShot.MeshSurfaceType = modConverters.ImageData.SurfaceType.Floating
        Else
            SnapShot.MeshSurfaceType = modConverters.ImageData.SurfaceType.Stitched
        End If

        SnapShot.Update3D()
        ' Stopping the sensor leaves the live preview halted until the streams are set up again.
        _sensor.Stop()
        UpdateDisplay(SnapShot.Get3DData)
        TakeSnapshot.IsEnabled = True
        SnapImageCompleted()


    End Sub

    ''' <summary>
    ''' Export Snapshot to Obj File.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ExportToOBJ() Handles ExportOBJ.Click
        If SnapShot Is Nothing Then
            MsgBox("Please Capture data first (Camera Button).", MsgBoxStyle.Information, "No 3D Data Available")
            Exit Sub
        End If
        Dim sfd As New Microsoft.Win32.SaveFileDialog
        With sfd
            .AddExtension = True
            .DefaultExt = ".obj"
            .OverwritePrompt = True
            .FilterIndex = 1
            .Filter = "Obj Files (*.obj)|*.obj|All Files (*.*)|*.*"
        End With
        ' ShowDialog returns a nullable Boolean, so the file is written only on an explicit True.
        If sfd.ShowDialog = True Then
            SaveOBJ(sfd.FileName, SnapShot.Get3DData)
        End If
    End Sub
    ''' <summary>
    ''' Writes the mesh as a Wavefront OBJ. When a texture exists, it also saves the image as
    ''' texture.png in a folder named after the file and writes an MTL file beside it that points at
    ''' that image. Each vertex is written as position, texture coordinate and normal, so one index
    ''' serves all three in the face lines.
    ''' </summary>
    Private Sub SaveOBJ(ByRef FileName As String, ByRef Data As modMesh.DataGroup)
        Dim sw As New StreamWriter(FileName)
        ' Every coordinate is multiplied by this factor, so a vertex at Z 1500 is written as 1.5.
        Dim pointsize As Double = 0.001
        Dim bHasTexture As Boolean = Data.TextureImg IsNot Nothing AndAlso Data.TextureImg.Source IsNot Nothing
        If bHasTexture Then
            ' Mid up to Len minus 4 drops the last four characters, the .obj extension; for
            ' scan.obj the texture folder is scan, beside it.
            If Not My.Computer.FileSystem.DirectoryExists(Mid(FileName, 1, Len(FileName) - 4) & "/") Then
                My.Computer.FileSystem.CreateDirectory(Mid(FileName, 1, Len(FileName) - 4) & "/")
            End If
        End If
        Dim FileDirectory As String = My.Computer.FileSystem.GetFileInfo(FileName).DirectoryName
        ' Removing the folder part and then, with Mid from 2, the leading separator leaves
        ' scan.obj. Removing the extension then leaves scan.
        Dim FileNameMTL As String = Mid(FileName.Replace(FileDirectory, ""), 2)

        Dim fileExt As String = My.Computer.FileSystem.GetFileInfo(FileName).Extension
        Dim FileNameNoExt As String = FileNameMTL.Replace(fileExt, "")
        Dim TextureImgName As String = "texture.png"

        ' Full path where the PNG is saved; the next line holds the same image as a path relative
        ' to the OBJ, scan\texture.png, which the MTL refers to.
        Dim FilePathSaveTo As String = Mid(FileName, 1, Len(FileName) - 4) & "\" & TextureImgName
        Dim MTLPathImg As String = FileNameNoExt & "\" & TextureImgName
        Dim MTLName As String = Mid(FileName, 1, Len(FileName) - 4) & ".mtl"


        If bHasTexture Then
            ' The texture source is copied into a WriteableBitmap and saved as a single PNG frame.
            Dim fs As New FileStream(FilePathSaveTo, FileMode.Create)
            Dim encoder As PngBitmapEncoder
            Dim Wbmp As WriteableBitmap = New WriteableBitmap(Data.TextureImg.Source)
            encoder = New PngBitmapEncoder
            encoder.Frames.Add(BitmapFrame.Create(Wbmp))
            encoder.Save(fs)
            fs.Close()

            ' -- Create .mtl File associated with this .obj file.
            Dim swMTL As New StreamWriter(MTLName)
            ' Defines one material with black ambient, white diffuse and gray specular color,
            ' using the saved PNG as its diffuse map.
            swMTL.WriteLine("# " & AppName & " MTL File: ")
            swMTL.WriteLine("# Material Count: 1")
            swMTL.WriteLine()
            swMTL.WriteLine("newmtl default_texture")
            swMTL.WriteLine("Ka 0.000000 0.000000 0.000000")
            swMTL.WriteLine("Kd 1.000000 1.000000 1.000000")
            swMTL.WriteLine("Ks 0.330000 0.330000 0.330000")
            swMTL.WriteLine("map_Kd " & MTLPathImg)

            swMTL.Close()

            ' The mtllib and usemtl lines link the OBJ to the material; without a texture only the
            ' header lines are written.
            sw.WriteLine("#" & AppName & " OBJ File")
            sw.WriteLine("# File units = meters")

            sw.WriteLine("mtllib " & FileNameNoExt & ".mtl")
            sw.WriteLine()
            sw.WriteLine("usemtl default_texture")
            sw.WriteLine()

        Else
            sw.WriteLine("#" & AppName & " OBJ File")
            sw.WriteLine("# File units = meters")

        End If

        ' Write the vertices and associated information, with a decimal point in any culture.
        For i As Integer = 0 To Data.Vertices.Count - 1
            sw.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "v {0} {1} {2}", CSng(Data.Vertices.Item(i).Location.X * pointsize), CSng(Data.Vertices.Item(i).Location.Y * pointsize), CSng(Data.Vertices.Item(i).Location.Z * pointsize)))
            ' V is written as 1 minus Y because OBJ puts the texture origin at the bottom left,
            ' while WPF puts it at the top left.
            sw.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "vt {0} {1}", CSng(Data.Vertices.Item(i).TextureCoordinate.X), (1 - CSng(Data.Vertices.Item(i).TextureCoordinate.Y))))
            Dim nrml As New Vector3D(Data.Vertices.Item(i).Normal.X, Data.Vertices.Item(i).Normal.Y, Data.Vertices.Item(i).Normal.Z)
            ' Normals are written reversed from those stored on the vertices.
            nrml.Negate()

            sw.WriteLine(String.Format(Globalization.CultureInfo.InvariantCulture, "vn {0} {1} {2}", CSng(nrml.X), CSng(nrml.Y), CSng(nrml.Z)))

        Next

        For i As Integer = 0 To Data.Children.Count - 1
            sw.Write("f")
            Dim strVert As String
            For j As Integer = 0 To Data.Children.Item(i).Verts.Length - 1
                ' OBJ indices start at 1, so a child with Verts 0, 1 and 2 is written as f 1/1/1
                ' 2/2/2 3/3/3.
                strVert = (Data.Children.Item(i).Verts(j) + 1).ToString
                sw.Write(" " & strVert & "/" & strVert & "/" & strVert)
            Next

            sw.WriteLine()
        Next
        MsgBox("Done")
        sw.Close()
    End Sub
#End Region

#Region "3D Interactions"
    ''' <summary>
    ''' Moves the camera by Delta over 500 times LookDirection. SetCenter makes LookDirection reach
    ''' from the camera to the model's center, so one wheel notch of 120 covers 0.24 of that
    ''' starting distance. Forward notches move the camera closer.
    ''' </summary>
    Private Sub Zoom_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles Track3DN.MouseWheel
        Cursor = Cursors.SizeNS
        Dim dMove As Double = e.Delta / 500
        Dim mult As Double = 1

        dMove = dMove * mult

        Dim t3dGroup As New Transform3DGroup
        ' The translation is the first child, so it applies in the camera's own frame before the
        ' existing transform and follows the current view.
        t3dGroup.Children.Add(New TranslateTransform3D(dMove * Camera3DN.LookDirection))
        t3dGroup.Children.Add(Camera3DN.Transform)

        Camera3DN.Transform = t3dGroup
        Cursor = Nothing
    End Sub

    Private Sub Button_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' The codes Track3D_MouseMove reads: 1 left (rotate or roll), 2 middle (move along the
        ' view), 3 right (pan).
        Select Case e.ChangedButton
            Case MouseButton.Left
                mDown = 1
            Case MouseButton.Middle
                mDown = 2
            Case MouseButton.Right
                mDown = 3
        End Select
        ' Taken as Track3D_MouseMove takes pt, so the first move does not jump.
        Dim ptMouse As Point = Mouse.GetPosition(Track3DN)
        mLastPos = New Point(ptMouse.X - (Track3DN.ActualWidth / 2), (Track3DN.ActualHeight / 2) - ptMouse.Y)
        mMove = False
    End Sub

    ''' <summary>
    ''' Clearing mDown makes Track3D_MouseMove ignore movement until the next button press.
    ''' </summary>
    Private Sub Button_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Track3DN.MouseUp

        mDown = 0
        Cursor = Nothing
    End Sub


    ''' <summary>
    ''' Turns a drag on Track3DN into a camera change, wrapping a new transform around the old one
    ''' on each event. A left drag rotates about mCenter: as a trackball near the middle of the
    ''' view, or as a roll about the view axis near the edge. A right drag pans and a middle drag
    ''' moves along the view.
    ''' </summary>
    Private Sub Track3D_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Track3DN.MouseMove
        If mDown = 0 Then Exit Sub ' no processing is neccessary if no mouse buttons were donw
        Dim ptMouse As Point = Mouse.GetPosition(Track3DN)
        ' Uses the same centered, Y-up coordinates as Button_MouseDown, so xDiff and yDiff give
        ' the drag since the last event.
        Dim pt As New Point(ptMouse.X - (Track3DN.ActualWidth / 2), (Track3DN.ActualHeight / 2) - ptMouse.Y)
        Dim xDiff As Double = pt.X - mLastPos.X
        Dim yDiff As Double = pt.Y - mLastPos.Y
        Dim mtrxCam As Matrix3D = Camera3DN.Transform.Value
        Dim Delta As Double = 0
        Dim t3dGroup As New Transform3DGroup


        If mDown = 1 Then ' only when the left mouse button is pressed down
            mMove = True
            If xDiff <> 0 AndAlso yDiff <> 0 Then
                Delta = Math.Asin(Math.Abs(yDiff) / Math.Sqrt(xDiff ^ 2 + yDiff ^ 2))
                If xDiff < 0 AndAlso yDiff > 0 Then
                    Delta = Delta + Math.PI / 2
                ElseIf xDiff < 0 AndAlso yDiff < 0 Then
                    Delta = Delta + Math.PI
                ElseIf xDiff > 0 AndAlso yDiff < 0 Then
                    Delta = Delta + Math.PI * 1.5F
                End If
            ElseIf xDiff = 0 AndAlso yDiff <> 0 Then
                Delta = If(Math.Sign(yDiff) > 0, Math.PI / 2, Math.PI * 1.5F)
            ElseIf xDiff <> 0 AndAlso yDiff = 0 Then
                Delta = If(Math.Sign(xDiff) > 0, 0, Math.PI)
            End If
            Dim AxisAngle As Double = Delta + Math.PI / 2
            Dim vAx As Vector3D = New Vector3D(Math.Cos(AxisAngle) * 4, Math.Sin(AxisAngle) * 4, 0)

            Dim Length As Double
            ' 0.02 radians per pixel of drag: a 10-pixel drag turns 0.2 radians, about 11.5
            ' degrees. The value is converted to degrees below because Quaternion takes its angle
            ' in degrees.
            Dim AngleDiff As Double = 0.02 * Math.Sqrt(xDiff ^ 2 + yDiff ^ 2)

            ' Length becomes half the smaller side of V3D, the radius of a circle around the
            ' center of the view.
            Length = V3D.ActualHeight
            If V3D.ActualWidth < Length Then
                Length = V3D.ActualWidth
            End If
            If Length > 0 Then
                Length = Length / 2

                ' Outside the circle the drag rolls the view; inside it the view tumbles. In a 640
                ' by 480 view the radius is 240, so a pointer 200 right and 150 up, which is 250
                ' from the center, rolls.
                If pt.X ^ 2 + pt.Y ^ 2 > Length ^ 2 Then

                    Dim vAxCam As Vector3D
                    Dim q As Quaternion
                    Dim qrRot As QuaternionRotation3D
                    Dim flgPn As Boolean

                    ' In each quadrant the drag picks the roll direction, and the cursor arrow
                    ' shows which way the roll goes.
                    If pt.X >= 0 AndAlso pt.Y >= 0 Then
                        If xDiff >= 0 OrElse yDiff < 0 Then
                            flgPn = True
                            Cursor = Cursors.ScrollSE
                        Else
                            flgPn = False
                            Cursor = Cursors.ScrollNW
                        End If
                    ElseIf pt.X < 0 AndAlso pt.Y >= 0 Then
                        If xDiff >= 0 OrElse yDiff >= 0 Then
                            flgPn = True
                            Cursor = Cursors.ScrollNE
                        Else
                            flgPn = False
                            Cursor = Cursors.ScrollSW
                        End If
                    ElseIf pt.X < 0 AndAlso pt.Y < 0 Then
                        If xDiff < 0 OrElse yDiff >= 0 Then
                            flgPn = True
                            Cursor = Cursors.ScrollNW
                        Else
                            flgPn = False
                            Cursor = Cursors.ScrollSE
                        End If
                    Else
                        If xDiff < 0 OrElse yDiff < 0 Then
                            flgPn = True
                            Cursor = Cursors.ScrollSW
                        Else
                            flgPn = False
                            Cursor = Cursors.ScrollNE
                        End If
                    End If
                    vAxCam = New Vector3D(0, 0, 1)

                    ' The roll axis is the camera's local Z taken through the current camera
                    ' matrix, so it follows the view after earlier turns.
                    vAx = Vector3D.Multiply(vAxCam, mtrxCam)
                    If flgPn Then
                        q = New Quaternion(vAx, AngleDiff * 180 / Math.PI)
                        qrRot = New QuaternionRotation3D(q)
                        ' The rotation comes after the existing transform in the group, so it
                        ' turns the placed camera about mCenter in world space.
                        t3dGroup.Children.Add(Camera3DN.Transform)
                        t3dGroup.Children.Add(New RotateTransform3D(qrRot, mCenter))

                    Else
                        q = New Quaternion(vAx, -AngleDiff * 180 / Math.PI)
                        qrRot = New QuaternionRotation3D(q)
                        t3dGroup.Children.Add(Camera3DN.Transform)
                        t3dGroup.Children.Add(New RotateTransform3D(qrRot, mCenter))

                    End If
                Else
                    Cursor = Cursors.ScrollAll
                    ' The tumble axis lies in the view plane at right angles to the drag, so a
                    ' drag to the right turns about the up axis. The camera matrix then carries
                    ' the axis into world space.
                    Dim vAxCam As New Vector3D(-yDiff, xDiff, 0)
                    vAx = Vector3D.Multiply(vAxCam, mtrxCam)
                    If vAx.X = 0 AndAlso vAx.Y = 0 AndAlso vAx.Z = 0 Then Exit Sub   ' prevent Quaternion(0,0,0,phi)
                    Dim q As New Quaternion(vAx, -AngleDiff * 180 / Math.PI)
                    Dim qrRot As New QuaternionRotation3D(q)


                    t3dGroup.Children.Add(Camera3DN.Transform)
                    t3dGroup.Children.Add(New RotateTransform3D(qrRot, mCenter))

                End If
            End If


        ElseIf mDown = 3 Then 'middle'right button
            mMove = True
            Cursor = Cursors.SizeAll
            Dim vec As Vector3D = Point3D.Subtract(mCenter, Camera3DN.Position)
            ' Pan scale: the distance to mCenter times the tangent of half the field of view,
            ' which is the half-height of the view at that distance. A 45-degree field at distance
            ' 1000 gives about 414.
            Dim Length = vec.Length * Math.Tan(Camera3DN.FieldOfView / 360 * Math.PI)
            ' A drag across half the view height moves the camera by that whole half-height. In
            ' the example, 48 pixels in a 480-high view gives 0.2, about 83 units.
            Dim VecX = -2 * yDiff / Track3DN.ActualHeight
            Dim VecY = -2 * xDiff / Track3DN.ActualWidth
            Dim vecAx As Vector3D = Vector3D.CrossProduct(vec, Camera3DN.UpDirection)
            ' The move combines the up direction with a unit sideways vector, the cross product of
            ' the view and up directions.
            Dim vecMove As Vector3D = VecX * Length * Camera3DN.UpDirection + VecY * Length * vecAx / vecAx.Length

            ' Placed before the existing transform, so the shift happens in the camera's own
            ' frame.
            t3dGroup.Children.Add(New TranslateTransform3D(vecMove))
            t3dGroup.Children.Add(Camera3DN.Transform)


        ElseIf mDown = 2 Then    ' middle mouse button
            mMove = True
            Cursor = Cursors.SizeNS
            ' Each pixel dragged upward moves back one hundredth of LookDirection, and each pixel
            ' downward moves forward.
            t3dGroup.Children.Add(New TranslateTransform3D(-yDiff / 100 * Camera3DN.LookDirection))
            t3dGroup.Children.Add(Camera3DN.Transform)

        End If
        Camera3DN.Transform = t3dGroup
        mLastPos = pt
    End Sub


    ''' <summary>
    ''' Rebuilds the scene from a mesh. All faces go into one MeshGeometry3D, textured through an
    ''' image brush, or with green front and gray back faces when there is no texture. The camera is
    ''' then reset to frame the mesh and the lights are added. Clearing the group first means each
    ''' call replaces the previous model.
    ''' </summary>
    Private Sub UpdateDisplay(ByRef DisplayData As modMesh.DataGroup)
        If DisplayData Is Nothing Then Exit Sub
        Dim Model3DGp As New Model3DGroup()
        Dim texture As DiffuseMaterial
        Dim textureBack As DiffuseMaterial
        textureBack = Nothing
        If DisplayData.TextureImg IsNot Nothing Then
            Dim ImgBrush As New ImageBrush(DisplayData.TextureImg.Source)
            texture = New DiffuseMaterial(ImgBrush)
        Else
            texture = New DiffuseMaterial(New SolidColorBrush(Colors.LightGreen))
            textureBack = New DiffuseMaterial(New SolidColorBrush(Colors.LightGray))
        End If
        Group3DN.Children.Clear()

        Dim SurfaceModel As GeometryModel3D
        Dim SurfaceMesh As MeshGeometry3D
        Dim Triangles() As modMesh.STL
        Dim TrianglePositions() As Point3D
        Dim TriangleNormals() As Vector3D
        Dim TriangleTextureCoords() As Point

        SurfaceModel = New GeometryModel3D()
        SurfaceMesh = New MeshGeometry3D()

        Dim IsZeroLenght As Boolean = False '--added so models with NO data are asigned a texture to the front & back faces, and to prevent culling issues.

        Dim Counter As Integer = 0


        ' Every corner of every triangle is added as its own position with the next index, so no
        ' vertices are shared and Counter always equals the number of positions.
        For i As Integer = 0 To DisplayData.Children.Count - 1
            Triangles = DisplayData.Children.Item(i).ToSTL(DisplayData.Vertices)

            If Triangles IsNot Nothing Then
                For j As Integer = 0 To Triangles.Length - 1
                    TrianglePositions = Triangles(j).GetPositions
                    TriangleNormals = Triangles(j).GetNormals
                    TriangleTextureCoords = Triangles(j).GetTextureCoords

                    For k As Integer = 0 To TrianglePositions.Length - 1
                        SurfaceMesh.Positions.Add(TrianglePositions(k))
                        SurfaceMesh.Normals.Add(TriangleNormals(k))
                        SurfaceMesh.TextureCoordinates.Add(TriangleTextureCoords(k))
                        SurfaceMesh.TriangleIndices.Add(Counter)
                        Counter += 1
                    Next
                Next
            Else
                ' A child that yields no triangles only sets the flag; the four placeholder
                ' texture coordinates are added once, after the loop.
                IsZeroLenght = True
            End If
        Next

        If IsZeroLenght Then  '--added so models with NO data are asigned a texture to the front & back faces, and to prevent culling issues.
            SurfaceMesh.TextureCoordinates.Add(New Point(0, 0))
            SurfaceMesh.TextureCoordinates.Add(New Point(0, 1))
            SurfaceMesh.TextureCoordinates.Add(New Point(1, 0))
            SurfaceMesh.TextureCoordinates.Add(New Point(1, 1))
        End If
        SurfaceModel.Geometry = SurfaceMesh
        SurfaceModel.Material = texture
        If textureBack Is Nothing Then
            ' With a texture, both sides use it; otherwise the gray back material shows the back
            ' faces.
            SurfaceModel.BackMaterial = texture
        Else
            SurfaceModel.BackMaterial = textureBack
        End If
        Model3DGp.Children.Add(SurfaceModel)


        If Model3DGp IsNot Nothing Then
            Group3DN.Children.Add(Model3DGp)
        End If
        ' SetCenter resets the camera, so any earlier rotation or zoom is lost whenever the
        ' display is rebuilt.
        SetCenter(DisplayData)
        Group3DN.Children.Add(SetCubeLights)
    End Sub
    ''' <summary>
    ''' Frames the mesh. It finds the bounds and center and places the camera on the positive Z
    ''' side, at the middle of X and Y, looking straight at the center. It clears earlier transforms
    ''' and adds a 180-degree roll about the view axis through mCenter.
    ''' </summary>
    Private Sub SetCenter(ByRef Data As modMesh.DataGroup)   ' used in mouse move for correct rotation of models
        Dim Max As Point3D
        Dim Min As Point3D
        Max = New Point3D
        Min = New Point3D


        mCenter = FindDisplayedCenter(Max, Min, Data.Vertices)

        Dim vUp As New Vector3D(0, 1, 0)
        Dim Extent As Double
        ' Chooses the side that fills more of the viewport: a mesh 400 wide and 200 high in an 800
        ' by 600 view gives 0.5 against 0.33, so the width is used.
        If (Max.X - Min.X) / V3D.ActualWidth >= (Max.Y - Min.Y) / V3D.ActualHeight Then
            Extent = Max.X - Min.X
        Else
            Extent = Max.Y - Min.Y
        End If
        Extent = Extent * 2
        Dim pCamera As New Point3D
        pCamera.X = (Max.X + Min.X) / 2
        pCamera.Y = (Max.Y + Min.Y) / 2
        ' The doubled extent divided by twice the tangent of half the field of view, counted from
        ' the largest Z. In the example, with a 45-degree field, 800 over 2 times tan 22.5 degrees
        ' is about 966.
        pCamera.Z = Max.Z + Extent / (2 * Math.Tan(Camera3DN.FieldOfView / 360 * Math.PI))

        ' X and Y are 0, so the camera looks along negative Z, and the vector's length equals the
        ' distance to the center, which sets the scale of zoom and middle drag.
        Dim vCam As New Vector3D
        vCam.X = (Max.X + Min.X) / 2 - pCamera.X
        vCam.Y = (Max.Y + Min.Y) / 2 - pCamera.Y
        vCam.Z = (Max.Z + Min.Z) / 2 - pCamera.Z
        With Camera3DN
            .Transform = New MatrixTransform3D
            .Position = pCamera
            .LookDirection = vCam
            .UpDirection = vUp
        End With

        Dim t3dg As New Transform3DGroup
        t3dg.Children.Add(Camera3DN.Transform)
        ' The transform was just reset, so the axis is plain Z, and the rotation is wrapped around
        ' the identity.
        t3dg.Children.Add(New RotateTransform3D(New QuaternionRotation3D(New Quaternion(Vector3D.Multiply(New Vector3D(0, 0, 1), Camera3DN.Transform.Value), 180)), mCenter))

        Camera3DN.Transform = t3dg
    End Sub
    ''' <summary>
    ''' Returns the center of the vertices' bounding box and passes its corners back through Max and
    ''' Min. With no vertices, both corners are set to the origin. With exactly one vertex, neither
    ''' branch runs and the corners keep what the caller passed. In both of those cases the function
    ''' returns the default Point3D, the origin.
    ''' </summary>
    Private Function FindDisplayedCenter(ByRef Max As Point3D, ByRef Min As Point3D, ByVal Vertices As List(Of Vertex)) As Point3D
        Dim first As Integer
        If Vertices Is Nothing OrElse Vertices.Count = 0 Then
            Max = New Point3D
            Min = New Point3D
        ElseIf Vertices.Count > 1 Then

            Dim i As Integer
            ' This loop only seeds both corners from the first vertex and starts the scan at the
            ' second; it exits on its first pass.
            For i = 0 To Vertices.Count - 1
                If i < Vertices.Count - 1 Then
                    first = i + 1
                End If
                Max = Vertices.Item(i).Location
                Min = Vertices.Item(i).Location
                Exit For
            Next
            For s As Integer = first To Vertices.Count - 1
                With Vertices.Item(s)
                    ' ElseIf is enough because the corners start at a real vertex, so Max never
                    ' falls below Min and a value above Max cannot also be below Min.
                    If .Location.X > Max.X Then
                        Max.X = .Location.X
                    ElseIf .Location.X < Min.X Then
                        Min.X = .Location.X
                    End If

                    If .Location.Y > Max.Y Then
                        Max.Y = .Location.Y
                    ElseIf .Location.Y < Min.Y Then
                        Min.Y = .Location.Y
                    End If

                    If .Location.Z > Max.Z Then
                        Max.Z = .Location.Z
                    ElseIf .Location.Z < Min.Z Then
                        Min.Z = .Location.Z
                    End If
                End With
            Next
            ' Midpoint of each axis; X from -100 to 300 gives 100.
            Return New Point3D((Max.X + Min.X) / 2, (Max.Y + Min.Y) / 2, (Max.Z + Min.Z) / 2)

        End If
    End Function

    ''' <summary>
    ''' Eight white directional lights, one along each diagonal formed by plus or minus 1 on all
    ''' three axes, so a face pointing any way is lit by some of them.
    ''' </summary>
    Private Function SetCubeLights() As Model3DGroup
        Dim l3DGroup As New Model3DGroup
        l3DGroup.Children.Add(New DirectionalLight(Colors.White, New Vector3D(1, 1, 1)))
        l3DGroup.Children.Add(New DirectionalLight(Colors.White, New Vector3D(1, -1, 1)))
        l3DGroup.Children.Add(New DirectionalLight(Colors.White, New Vector3D(-1, 1, 1)))
        l3DGroup.Children.Add(New DirectionalLight(Colors.White, New Vector3D(-1, -1, 1)))
        l3DGroup.Children.Add(New DirectionalLight(Colors.White, New Vector3D(1, 1, -1)))
        l3DGroup.Children.Add(New DirectionalLight(Colors.White, New Vector3D(1, -1, -1)))
        l3DGroup.Children.Add(New DirectionalLight(Colors.White, New Vector3D(-1, 1, -1)))
        l3DGroup.Children.Add(New DirectionalLight(Colors.White, New Vector3D(-1, -1, -1)))
        Return l3DGroup
    End Function
#End Region

#Region "Snapshot Settings"
    ''' <summary>
    ''' Switches the stored capture between floating and stitched surfaces, then rebuilds and
    ''' redisplays the mesh from the same data without a new capture. Before any capture it does
    ''' nothing.
    ''' </summary>
    Private Sub ToggleGenerateFlotingSurfaces() Handles ToggleFloating3D.Click
        If SnapShot Is Nothing Then Exit Sub
        If ToggleFloating3D.IsChecked Then
            SnapShot.MeshSurfaceType = modConverters.ImageData.SurfaceType.Floating
        Else
            SnapShot.MeshSurfaceType = modConverters.ImageData.SurfaceType.Stitched
        End If
        SnapShot.Update3D()
        UpdateDisplay(SnapShot.Get3DData)
    End Sub
    ''' <summary>
    ''' Applies a new far cutoff when Return, Tab or Space is pressed in the box. The text is parsed
    ''' with the current culture. If it is not a number, the box turns coral and nothing else
    ''' changes. Otherwise the coral mark is cleared, the cutoff is stored, and both cutoffs are
    ''' applied and redisplayed, which also resets the camera.
    ''' </summary>
    Private Sub ApplyUpperLimitTextChanged(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtCutoffMax.KeyDown
        If e.Key = Key.Return OrElse e.Key = Key.Tab OrElse e.Key = Key.Space Then

            If SnapShot Is Nothing Then Exit Sub
            Dim dblNum As Double
            If Not Double.TryParse(txtCutoffMax.Text, dblNum) Then
                txtCutoffMax.Background = New SolidColorBrush(Colors.Coral)
                Exit Sub
            Else

                txtCutoffMax.Background = Nothing
            End If
            _farZ = dblNum

            SnapShot.UpdateDataRange(_nearZ, _farZ)
            UpdateDisplay(SnapShot.Get3DData)

        End If
    End Sub
    ''' <summary>
    ''' Same steps as the far cutoff handler, for the near cutoff kept in _nearZ.
    ''' </summary>
    Private Sub ApplyLowerLimitTextChanged(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtCutoffMin.KeyDown
        If e.Key = Key.Return OrElse e.Key = Key.Tab OrElse e.Key = Key.Space Then
            If SnapShot Is Nothing Then Exit Sub
            Dim dblNum As Double
            If Not Double.TryParse(txtCutoffMin.Text, dblNum) Then
                txtCutoffMin.Background = New SolidColorBrush(Colors.Coral)
                Exit Sub
            Else
                txtCutoffMin.Background = Nothing
            End If
            _nearZ = dblNum
            SnapShot.UpdateDataRange(_nearZ, _farZ)
            UpdateDisplay(SnapShot.Get3DData)


        End If
    End Sub
#End Region

    ''' <summary>
    ''' Decides at startup whether the window may stay open. It fetches a short text through
    ''' WebData.Access, splits it on commas and reads the first field as an integer. A value above
    ''' AppNum allows startup; anything else shows the text from its fifth character onward and
    ''' refuses. A Nothing or empty result shows a connection message. Any exception, for example a
    ''' first field that is not a number, leaves the result False.
    ''' </summary>
    Private Function ApplicationIsStillValid() As Boolean
        Dim Result As Boolean = False
        Try
            '--Check Beta Version:
            Dim txt As String
            Dim wCheck As New WebData.Access
            txt = wCheck.DownloadSync("https://www.vendor.example/pg3d/lic/beta_lic.txt")
            If txt Is Nothing OrElse txt = "" Then
                MsgBox("Unable to reach server. Please make sure you are connected to the internet." & ControlChars.CrLf &
                       "Closing Application...", MsgBoxStyle.Critical, "Internet Access required")
                Return False
            End If
            ' RemoveEmptyEntries drops empty fields, so leading or repeated commas do not shift
            ' the first field.
            Dim info() As String = txt.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

            '  expired
            If CInt(info(0)) <= AppNum Then
                MsgBox(Mid(txt, 5))
            Else
                Result = True ' App is fine! 
            End If

        Catch ex As Exception

        End Try
        ' Result is True only when the first field exceeded AppNum; with AppNum at 100, a field of
        ' 101 passes and 100 does not.
        Return Result
    End Function
End Class
